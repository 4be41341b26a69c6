' Defines the client-side shapes of the data and messages exchanged with a WCF service: three data
' contracts (Festivos, PCuentas, OInternacionales) and four message contracts covering the
' procPagosProYPagos and EvaluarRTA operations. The data contract classes are filled by
' DataContractSerializer from the service's XML. They keep any element they do not recognise in
' ExtensionData, so that element is written back unchanged when the object is sent again. Each of
' their setters raises PropertyChanged only when the stored value actually changes. The request
' classes carry the inputs of a call in a fixed body order, and each response carries the result
' plus parts that come back from the service. The contract names, namespaces, member names and
' Order values decide the XML on the wire, so they must keep matching the service's contract.
Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The data contract Name and Namespace decide the XML type the serializer reads and writes, so
    ''' renaming the class leaves the wire format unchanged while editing either value breaks
    ''' matching with the service. DebuggerStepThrough makes the debugger step over these accessors.
    ''' The Serializable attribute also lets binary formatters serialize the class through its
    ''' fields.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Festivos", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Festivos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps this field out of field-based binary serialization.
        ''' DataContractSerializer instead reaches unknown elements through the ExtensionData
        ''' property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets field-based deserialization accept a stream that lacks this field. On
        ''' the data contract path, a missing element likewise leaves the field at Nothing, because
        ''' DataMember here is not marked required.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AnioField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DiaField As String
        
        ''' <summary>
        ''' Fecha is a value type, so when its element is absent it stays Date.MinValue rather than
        ''' Nothing; callers cannot tell "not sent" from that value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MesField As String
        
        ''' <summary>
        ''' On read, the serializer stores elements that match no DataMember here. On write, it
        ''' emits them again, so fields added by the service survive a round trip through this
        ''' object. Browsable(false) hides the property from designers, and its setter raises no
        ''' PropertyChanged.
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
        ''' With no Order given, DataContractSerializer emits members in ordinal alphabetical order
        ''' of their names: Anio, Descripcion, Dia, Fecha, Mes. Adding a member can therefore shift
        ''' positions in the XML even though no existing member changes.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Anio() As String
            Get
                Return Me.AnioField
            End Get
            Set
                ' Strings are compared by reference, not content. Assigning a new string equal in
                ' text to the current one still stores it and raises PropertyChanged. Assigning
                ' the same instance, or Nothing when the field is already Nothing, does neither.
                If (Object.ReferenceEquals(Me.AnioField, value) <> true) Then
                    Me.AnioField = value
                    Me.RaisePropertyChanged("Anio")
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
        Public Property Dia() As String
            Get
                Return Me.DiaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DiaField, value) <> true) Then
                    Me.DiaField = value
                    Me.RaisePropertyChanged("Dia")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fecha() As Date
            Get
                Return Me.FechaField
            End Get
            Set
                ' Date.Equals compares only the tick count and ignores Kind. A value with the same
                ' ticks but a different Kind is treated as unchanged, so it is neither stored nor
                ' announced.
                If (Me.FechaField.Equals(value) <> true) Then
                    Me.FechaField = value
                    Me.RaisePropertyChanged("Fecha")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Mes() As String
            Get
                Return Me.MesField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MesField, value) <> true) Then
                    Me.MesField = value
                    Me.RaisePropertyChanged("Mes")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each class declares its own event; no shared base carries it, so a change to
        ''' notification behaviour has to be repeated in every class here.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' VB's RaiseEvent does nothing when no handler is attached, which lets every setter call
        ''' this unconditionally. Handlers run synchronously on the setter's thread before the
        ''' setter returns, so an exception in a handler surfaces from the assignment. It is
        ''' Protected so a derived class can raise the same notification for its own properties.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Same pattern as Festivos: data contract name PCuentas in the same namespace, field-backed
    ''' properties with change notification, and ExtensionData for round-tripping unknown elements.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="PCuentas", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class PCuentas
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Excluded from field-based binary serialization; DataContractSerializer uses the
        ''' ExtensionData property instead.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCDescTipoCuentaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCIdBancoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCIdCuentaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCNoCuentaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCNombreBancoField As String
        
        ''' <summary>
        ''' As an Integer, this stays 0 when the element is absent from the XML, so a received 0 and
        ''' a missing value look the same.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PCTipoCuentaField As Integer
        
        ''' <summary>
        ''' The field and property spelling is the XML element name. Renaming the property without
        ''' adding a DataMember Name would change what the serializer looks for and drop the value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private nDococumentoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private tDocumentoField As String
        
        ''' <summary>
        ''' Holds elements of the incoming XML that match none of this class's members and writes
        ''' them back on the next send. Setting it raises no PropertyChanged.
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
        ''' Ordinal ordering puts upper-case names before lower-case ones. The XML order is
        ''' therefore PCDescTipoCuenta, PCIdBanco, PCIdCuenta, PCNoCuenta, PCNombreBanco,
        ''' PCTipoCuenta, then nDococumento and tDocumento at the end.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCDescTipoCuenta() As String
            Get
                Return Me.PCDescTipoCuentaField
            End Get
            Set
                ' Reference comparison: a freshly built string with the same text still counts as
                ' a change and raises PropertyChanged("PCDescTipoCuenta").
                If (Object.ReferenceEquals(Me.PCDescTipoCuentaField, value) <> true) Then
                    Me.PCDescTipoCuentaField = value
                    Me.RaisePropertyChanged("PCDescTipoCuenta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCIdBanco() As String
            Get
                Return Me.PCIdBancoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PCIdBancoField, value) <> true) Then
                    Me.PCIdBancoField = value
                    Me.RaisePropertyChanged("PCIdBanco")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCIdCuenta() As String
            Get
                Return Me.PCIdCuentaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PCIdCuentaField, value) <> true) Then
                    Me.PCIdCuentaField = value
                    Me.RaisePropertyChanged("PCIdCuenta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCNoCuenta() As String
            Get
                Return Me.PCNoCuentaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PCNoCuentaField, value) <> true) Then
                    Me.PCNoCuentaField = value
                    Me.RaisePropertyChanged("PCNoCuenta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCNombreBanco() As String
            Get
                Return Me.PCNombreBancoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PCNombreBancoField, value) <> true) Then
                    Me.PCNombreBancoField = value
                    Me.RaisePropertyChanged("PCNombreBanco")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PCTipoCuenta() As Integer
            Get
                Return Me.PCTipoCuentaField
            End Get
            Set
                ' Integer.Equals compares by value. Setting 5 while the field already holds 5 does
                ' nothing, and setting 6 stores it and notifies.
                If (Me.PCTipoCuentaField.Equals(value) <> true) Then
                    Me.PCTipoCuentaField = value
                    Me.RaisePropertyChanged("PCTipoCuenta")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property nDococumento() As String
            Get
                Return Me.nDococumentoField
            End Get
            Set
                ' The name passed to RaisePropertyChanged must match the property name exactly,
                ' because bound listeners match on that string; it is not checked at compile time.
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
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Raises PropertyChanged synchronously. When nothing is subscribed, the call has no
        ''' effect.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Same pattern for the OInternacionales contract. Most members here are Integer, so absent
    ''' elements deserialize as 0, and strings as Nothing.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="OInternacionales", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class OInternacionales
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Not part of field-based binary serialization; unknown data contract elements reach it
        ''' through the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AdministraRecursosField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CapitalField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CiudadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CobranzasField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EjercePoderField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EntidadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ExportacionField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GarantiasBancariasField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GirosField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ImportacionField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private InversionesField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MenejaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MonedaField As String
        
        ''' <summary>
        ''' Decimal keeps its scale as well as its value, and that scale is what gets serialized, so
        ''' 1.0 and 1.00 are written differently.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MontoField As Decimal
        
        ''' <summary>
        ''' The Member suffix exists only on the VB side. The DataMember on the property maps it to
        ''' the element name OInternacionales, the same as the class's contract name.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OInternacionalesMemberField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OstentaReconocimientoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PaisField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private StandbyField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TransferenciasField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private identificacionProductoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private tipoProductoField As String
        
        ''' <summary>
        ''' Stores elements the serializer could not map onto this class and re-emits them on write.
        ''' Browsable(false) keeps it out of property grids.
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
        ''' Without explicit Order values, the serialized order is ordinal alphabetical.
        ''' AdministraRecursos comes first, and the lower-case identificacionProducto and
        ''' tipoProducto fall after Transferencias at the end.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AdministraRecursos() As Integer
            Get
                Return Me.AdministraRecursosField
            End Get
            Set
                ' Value comparison: assigning the current number is ignored, and only a different
                ' number is stored and announced.
                If (Me.AdministraRecursosField.Equals(value) <> true) Then
                    Me.AdministraRecursosField = value
                    Me.RaisePropertyChanged("AdministraRecursos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Capital() As Integer
            Get
                Return Me.CapitalField
            End Get
            Set
                If (Me.CapitalField.Equals(value) <> true) Then
                    Me.CapitalField = value
                    Me.RaisePropertyChanged("Capital")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ciudad() As String
            Get
                Return Me.CiudadField
            End Get
            Set
                ' String identity check: equal text held in a different string instance still
                ' replaces the field and raises the event.
                If (Object.ReferenceEquals(Me.CiudadField, value) <> true) Then
                    Me.CiudadField = value
                    Me.RaisePropertyChanged("Ciudad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cobranzas() As Integer
            Get
                Return Me.CobranzasField
            End Get
            Set
                If (Me.CobranzasField.Equals(value) <> true) Then
                    Me.CobranzasField = value
                    Me.RaisePropertyChanged("Cobranzas")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EjercePoder() As Integer
            Get
                Return Me.EjercePoderField
            End Get
            Set
                If (Me.EjercePoderField.Equals(value) <> true) Then
                    Me.EjercePoderField = value
                    Me.RaisePropertyChanged("EjercePoder")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Entidad() As String
            Get
                Return Me.EntidadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EntidadField, value) <> true) Then
                    Me.EntidadField = value
                    Me.RaisePropertyChanged("Entidad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Exportacion() As Integer
            Get
                Return Me.ExportacionField
            End Get
            Set
                If (Me.ExportacionField.Equals(value) <> true) Then
                    Me.ExportacionField = value
                    Me.RaisePropertyChanged("Exportacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GarantiasBancarias() As Integer
            Get
                Return Me.GarantiasBancariasField
            End Get
            Set
                If (Me.GarantiasBancariasField.Equals(value) <> true) Then
                    Me.GarantiasBancariasField = value
                    Me.RaisePropertyChanged("GarantiasBancarias")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Giros() As Integer
            Get
                Return Me.GirosField
            End Get
            Set
                If (Me.GirosField.Equals(value) <> true) Then
                    Me.GirosField = value
                    Me.RaisePropertyChanged("Giros")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Importacion() As Integer
            Get
                Return Me.ImportacionField
            End Get
            Set
                If (Me.ImportacionField.Equals(value) <> true) Then
                    Me.ImportacionField = value
                    Me.RaisePropertyChanged("Importacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Inversiones() As Integer
            Get
                Return Me.InversionesField
            End Get
            Set
                If (Me.InversionesField.Equals(value) <> true) Then
                    Me.InversionesField = value
                    Me.RaisePropertyChanged("Inversiones")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Meneja() As String
            Get
                Return Me.MenejaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MenejaField, value) <> true) Then
                    Me.MenejaField = value
                    Me.RaisePropertyChanged("Meneja")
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
        Public Property Monto() As Decimal
            Get
                Return Me.MontoField
            End Get
            Set
                ' Decimal.Equals ignores scale. If Monto holds 1.0 and 1.00 is assigned, they
                ' compare equal, so the field keeps 1.0 and no event fires. The serialized text
                ' then stays 1.0.
                If (Me.MontoField.Equals(value) <> true) Then
                    Me.MontoField = value
                    Me.RaisePropertyChanged("Monto")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The Name override makes the serializer read and write an element called OInternacionales
        ''' for this property. Alphabetical ordering also uses that contract name, not the property
        ''' name, which puts it between Monto and OstentaReconocimiento.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute(Name:="OInternacionales")>  _
        Public Property OInternacionalesMember() As Integer
            Get
                Return Me.OInternacionalesMemberField
            End Get
            Set
                ' Notifies under the VB property name OInternacionalesMember, not the wire name,
                ' because binding listeners see the VB member.
                If (Me.OInternacionalesMemberField.Equals(value) <> true) Then
                    Me.OInternacionalesMemberField = value
                    Me.RaisePropertyChanged("OInternacionalesMember")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OstentaReconocimiento() As Integer
            Get
                Return Me.OstentaReconocimientoField
            End Get
            Set
                If (Me.OstentaReconocimientoField.Equals(value) <> true) Then
                    Me.OstentaReconocimientoField = value
                    Me.RaisePropertyChanged("OstentaReconocimiento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Pais() As String
            Get
                Return Me.PaisField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PaisField, value) <> true) Then
                    Me.PaisField = value
                    Me.RaisePropertyChanged("Pais")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Standby() As Integer
            Get
                Return Me.StandbyField
            End Get
            Set
                If (Me.StandbyField.Equals(value) <> true) Then
                    Me.StandbyField = value
                    Me.RaisePropertyChanged("Standby")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Transferencias() As Integer
            Get
                Return Me.TransferenciasField
            End Get
            Set
                If (Me.TransferenciasField.Equals(value) <> true) Then
                    Me.TransferenciasField = value
                    Me.RaisePropertyChanged("Transferencias")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Lower-case initial letter: ordinal ordering places this element after all upper-case
        ''' names, just before tipoProducto.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property identificacionProducto() As String
            Get
                Return Me.identificacionProductoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.identificacionProductoField, value) <> true) Then
                    Me.identificacionProductoField = value
                    Me.RaisePropertyChanged("identificacionProducto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property tipoProducto() As String
            Get
                Return Me.tipoProductoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.tipoProductoField, value) <> true) Then
                    Me.tipoProductoField = value
                    Me.RaisePropertyChanged("tipoProducto")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Shared helper for every setter in this class. With no subscribers, RaiseEvent is a
        ''' no-op.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' IsWrapped makes WCF put all body parts inside a single element named procPagosProYPagos in
    ''' the given namespace. The service must expect that wrapper name and namespace, or it will not
    ''' recognise the message. Each public field below is one body part.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="procPagosProYPagos", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class procPagosProYPagosRequest
        
        ''' <summary>
        ''' Order sets the part's position inside the wrapper, counting from 0. The service reads
        ''' parts in this sequence, so reordering or renumbering changes the message.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public isIdLorrinix As String
        
        ''' <summary>
        ''' Sent as an xs:decimal part. Decimal keeps trailing-zero scale, so a value of 100.50 is
        ''' written with two decimals.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public sValor As Decimal
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public sPagaduria As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public sUrlStorage As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=4)>  _
        Public sModeloVenta As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=5)>  _
        Public sIUEmpresa As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=6)>  _
        Public sTDocEmpresa As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=7)>  _
        Public sCuentaOrigen As String
        
        ''' <summary>
        ''' This part also appears in procPagosProYPagosResponse at Order 1. The caller sends a
        ''' ProyPagos and receives one back after the call, and the returned instance replaces the
        ''' sent one only in the response object.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=8)>  _
        Public oProyPagos As Fachada.SRVLorrinix7.ProyPagos
        
        ''' <summary>
        ''' Last part, at Order 9. Since it is a String, a value left at Nothing is sent as an empty
        ''' or nil element, not as a missing part.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=9)>  _
        Public fpago As String
        
        ''' <summary>
        ''' The parameterless constructor lets the WCF message formatter create an empty instance
        ''' and then assign each part from the incoming message.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns every part in the same sequence as its Order value. Arguments map to fields by
        ''' position, so two String parameters passed in swapped places compile silently and travel
        ''' under the wrong element names.
        ''' </summary>
        Public Sub New(ByVal isIdLorrinix As String, ByVal sValor As Decimal, ByVal sPagaduria As String, ByVal sUrlStorage As String, ByVal sModeloVenta As String, ByVal sIUEmpresa As String, ByVal sTDocEmpresa As String, ByVal sCuentaOrigen As String, ByVal oProyPagos As Fachada.SRVLorrinix7.ProyPagos, ByVal fpago As String)
            MyBase.New
            Me.isIdLorrinix = isIdLorrinix
            Me.sValor = sValor
            Me.sPagaduria = sPagaduria
            Me.sUrlStorage = sUrlStorage
            Me.sModeloVenta = sModeloVenta
            Me.sIUEmpresa = sIUEmpresa
            Me.sTDocEmpresa = sTDocEmpresa
            Me.sCuentaOrigen = sCuentaOrigen
            Me.oProyPagos = oProyPagos
            Me.fpago = fpago
        End Sub
    End Class
    
    ''' <summary>
    ''' Response wrapper for procPagosProYPagos: the result element comes first at Order 0, followed
    ''' by the returned ProyPagos part.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="procPagosProYPagosResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class procPagosProYPagosResponse
        
        ''' <summary>
        ''' The result arrives as raw XML in an XElement rather than a typed object. The caller
        ''' navigates the element tree itself, and nothing checks its structure at deserialization
        ''' time.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public procPagosProYPagosResult As System.Xml.Linq.XElement
        
        ''' <summary>
        ''' Carries the ProyPagos value returned by the service, the same part name and type sent in
        ''' the request at Order 8.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public oProyPagos As Fachada.SRVLorrinix7.ProyPagos
        
        ''' <summary>
        ''' Needed so WCF can create the response before filling its two parts from the reply.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the two parts in their Order sequence: the XML result, then the returned
        ''' ProyPagos.
        ''' </summary>
        Public Sub New(ByVal procPagosProYPagosResult As System.Xml.Linq.XElement, ByVal oProyPagos As Fachada.SRVLorrinix7.ProyPagos)
            MyBase.New
            Me.procPagosProYPagosResult = procPagosProYPagosResult
            Me.oProyPagos = oProyPagos
        End Sub
    End Class
    
    ''' <summary>
    ''' Wrapper for the EvaluarRTA call with three String parts: gxDocumento at Order 0, Codigo at 1
    ''' and Mensaje at 2. EvaluarRTAResponse sends back parts with these same names.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="EvaluarRTA", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class EvaluarRTARequest
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public gxDocumento As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public Codigo As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public Mensaje As String
        
        ''' <summary>
        ''' Lets WCF build an empty request before setting the three parts.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Positional assignment of three Strings of the same type. Swapping arguments compiles but
        ''' sends the values under the wrong element names.
        ''' </summary>
        Public Sub New(ByVal gxDocumento As String, ByVal Codigo As String, ByVal Mensaje As String)
            MyBase.New
            Me.gxDocumento = gxDocumento
            Me.Codigo = Codigo
            Me.Mensaje = Mensaje
        End Sub
    End Class
    
    ''' <summary>
    ''' Response wrapper: a Boolean result at Order 0, followed by gxDocumento, Codigo and Mensaje
    ''' at Orders 1 to 3. The caller gets the service's values for those three parts after the call,
    ''' alongside the result.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.MessageContractAttribute(WrapperName:="EvaluarRTAResponse", WrapperNamespace:="http://tempuri.org/", IsWrapped:=true)>  _
    Public Class EvaluarRTAResponse
        
        ''' <summary>
        ''' Sent as xs:boolean. If the element is absent, the field keeps False, so a missing result
        ''' reads the same as a negative one.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public EvaluarRTAResult As Boolean
        
        ''' <summary>
        ''' Same part names as in EvaluarRTARequest, but positions shifted by one, because the
        ''' result occupies Order 0 here.
        ''' </summary>
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public gxDocumento As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public Codigo As String
        
        <System.ServiceModel.MessageBodyMemberAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public Mensaje As String
        
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Assigns the result first, then the three returned strings, matching their Order values 0
        ''' to 3.
        ''' </summary>
        Public Sub New(ByVal EvaluarRTAResult As Boolean, ByVal gxDocumento As String, ByVal Codigo As String, ByVal Mensaje As String)
            MyBase.New
            Me.EvaluarRTAResult = EvaluarRTAResult
            Me.gxDocumento = gxDocumento
            Me.Codigo = Codigo
            Me.Mensaje = Mensaje
        End Sub
    End Class
End Namespace
