' Four data contracts that a service client sends and receives as plain property bags:
' DetallePuente, LorrinixFin, LorrinixTecnicos and UsuarioSistema. Each class keeps one private
' backing field per property. The data-contract serializer reads and writes the public properties.
' The fields carry OptionalField, and the classes are Serializable, so runtime formatters can also
' persist the fields directly. Every setter stores a value only when it differs from the current
' one and then raises PropertyChanged with the property's name. ExtensionData lets each object
' keep elements it does not recognise, so those elements survive a read-then-write round trip.
Option Strict On
Option Explicit On


Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The contract Name and Namespace, not the class name, decide which XML element the serializer
    ''' matches. Changing either, or moving the class, stops existing messages from binding to this
    ''' type; they will not fail loudly, they will just leave every member at its default.
    ''' DebuggerStepThrough makes the debugger step over all the accessors below.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="DetallePuente", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class DetallePuente
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds any incoming elements that this contract does not declare, so they are written
        ''' back out unchanged. NonSerialized keeps it out of runtime formatter output, so it
        ''' travels only through the data-contract path.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a runtime formatter read a stream that lacks this field without
        ''' throwing; the field then keeps its type default, which is Nothing for every String field
        ''' in these classes.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DocumentoField As String
        
        ''' <summary>
        ''' A Date field that never arrives stays at Date.MinValue, not Nothing, so callers cannot
        ''' tell "absent" from the earliest date by looking at this value alone.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaEfectivaField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdCuentaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDetalleField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdDiarioField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MemoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocTField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombreTField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocTField As String
        
        ''' <summary>
        ''' Like the other non-string members, an absent Valor reads as 0D, which is
        ''' indistinguishable from an explicit zero sent by the service.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As Decimal
        
        ''' <summary>
        ''' The serializer fills and reads this directly; it raises no PropertyChanged and does no
        ''' equality check, unlike the data members.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With no Name, Order or IsRequired given, the wire name is the property name and the
        ''' member is optional. Members are written in ordinal alphabetical order: Ctivo, Documento,
        ''' FechaEfectiva, IdCuenta, and so on through Valor. Renaming a property therefore changes
        ''' both the element name and possibly its position.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Strings are compared by reference, not by content. Setting "A" over a different
                ' String instance that also holds "A" still stores it and raises the event.
                ' Nothing over Nothing does nothing. Nothing to "" counts as a change.
                If (Object.ReferenceEquals(Me.CtivoField, value) <> true) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Documento() As String
            Get
                Return Me.DocumentoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.DocumentoField, value) <> true) Then
                    Me.DocumentoField = value
                    Me.RaisePropertyChanged("Documento")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaEfectiva() As Date
            Get
                Return Me.FechaEfectivaField
            End Get
            Set
                ' Date.Equals compares ticks only and ignores Kind. Assigning a Utc value with the
                ' same ticks as the stored Local value is treated as no change: the stored Kind
                ' stays Local and no event fires.
                If (Me.FechaEfectivaField.Equals(value) <> true) Then
                    Me.FechaEfectivaField = value
                    Me.RaisePropertyChanged("FechaEfectiva")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdDetalle() As String
            Get
                Return Me.IdDetalleField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdDetalleField, value) <> true) Then
                    Me.IdDetalleField = value
                    Me.RaisePropertyChanged("IdDetalle")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdDiario() As String
            Get
                Return Me.IdDiarioField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IdDiarioField, value) <> true) Then
                    Me.IdDiarioField = value
                    Me.RaisePropertyChanged("IdDiario")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPrestamo() As String
            Get
                Return Me.IdPrestamoField
            End Get
            Set
                ' Same reference test as the other String setters, so a handler may receive
                ' PropertyChanged for IdPrestamo even when the text is identical.
                If (Object.ReferenceEquals(Me.IdPrestamoField, value) <> true) Then
                    Me.IdPrestamoField = value
                    Me.RaisePropertyChanged("IdPrestamo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Memo() As String
            Get
                Return Me.MemoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.MemoField, value) <> true) Then
                    Me.MemoField = value
                    Me.RaisePropertyChanged("Memo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDocT() As String
            Get
                Return Me.NDocTField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDocTField, value) <> true) Then
                    Me.NDocTField = value
                    Me.RaisePropertyChanged("NDocT")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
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
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombreT() As String
            Get
                Return Me.NombreTField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NombreTField, value) <> true) Then
                    Me.NombreTField = value
                    Me.RaisePropertyChanged("NombreT")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDocT() As String
            Get
                Return Me.TDocTField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDocTField, value) <> true) Then
                    Me.TDocTField = value
                    Me.RaisePropertyChanged("TDocT")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As Decimal
            Get
                Return Me.ValorField
            End Get
            Set
                ' Decimal.Equals compares numeric value and ignores scale. With 1.0D stored,
                ' setting 1.00D is skipped: Valor keeps reporting 1.0, and listeners are not
                ' notified. Code that depends on the trailing zeros must clear the field first.
                If (Me.ValorField.Equals(value) <> true) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' A fresh instance built by the serializer has no subscribers while its setters run, so
        ''' deserialisation itself notifies no one. Handlers attached afterwards see only later
        ''' assignments.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so a derived class can announce changes to its own members. RaiseEvent does
        ''' nothing when no handler is attached. The name passed must match the property name
        ''' exactly, or binding listeners will ignore the notification.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Carries three Decimal members and nothing else; the change detection and defaults described
    ''' for DetallePuente apply here in the same way.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="LorrinixFin", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class LorrinixFin
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' Absent from the message, DTF, SMLV and USURA all read as 0D. A zero here may mean "not
        ''' sent" rather than a real zero value.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DTFField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SMLVField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private USURAField As Decimal
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DTF() As Decimal
            Get
                Return Me.DTFField
            End Get
            Set
                ' Decimal comparison by value: going from 5.50D to 5.5D is not a change, so the
                ' stored scale stays 5.50.
                If (Me.DTFField.Equals(value) <> true) Then
                    Me.DTFField = value
                    Me.RaisePropertyChanged("DTF")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SMLV() As Decimal
            Get
                Return Me.SMLVField
            End Get
            Set
                ' The same scale-insensitive check applies to SMLV; only a different numeric value
                ' replaces the field and notifies.
                If (Me.SMLVField.Equals(value) <> true) Then
                    Me.SMLVField = value
                    Me.RaisePropertyChanged("SMLV")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property USURA() As Decimal
            Get
                Return Me.USURAField
            End Get
            Set
                ' As with DTF and SMLV, an assignment equal in value to the current USURA is
                ' silently dropped.
                If (Me.USURAField.Equals(value) <> true) Then
                    Me.USURAField = value
                    Me.RaisePropertyChanged("USURA")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Groups two String members and one Date member. Wire order is FTPDescarga, FVERSIONLOCAL,
    ''' RVERSIONLOCAL, which is the ordinal sort of their names.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="LorrinixTecnicos", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class LorrinixTecnicos
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FTPDescargaField As String
        
        ''' <summary>
        ''' Defaults to Date.MinValue when the element is missing, which is separate from
        ''' RVERSIONLOCAL being Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FVERSIONLOCALField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private RVERSIONLOCALField As String
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FTPDescarga() As String
            Get
                Return Me.FTPDescargaField
            End Get
            Set
                ' Reference comparison: reassigning an equal but separately built String refires
                ' the event for FTPDescarga.
                If (Object.ReferenceEquals(Me.FTPDescargaField, value) <> true) Then
                    Me.FTPDescargaField = value
                    Me.RaisePropertyChanged("FTPDescarga")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FVERSIONLOCAL() As Date
            Get
                Return Me.FVERSIONLOCALField
            End Get
            Set
                ' The ticks-only comparison applies: changing only the Kind of FVERSIONLOCAL is
                ' ignored and not stored.
                If (Me.FVERSIONLOCALField.Equals(value) <> true) Then
                    Me.FVERSIONLOCALField = value
                    Me.RaisePropertyChanged("FVERSIONLOCAL")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property RVERSIONLOCAL() As String
            Get
                Return Me.RVERSIONLOCALField
            End Get
            Set
                ' RVERSIONLOCAL follows the same reference rule, so Nothing to "" raises a change
                ' while two separate copies of the same text also do.
                If (Object.ReferenceEquals(Me.RVERSIONLOCALField, value) <> true) Then
                    Me.RVERSIONLOCALField = value
                    Me.RaisePropertyChanged("RVERSIONLOCAL")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The widest of these contracts: mostly String members, plus an Integer, a Boolean and a Long,
    ''' each with its own default when absent. Wire order is ordinal alphabetical. For example,
    ''' EMPRESAA precedes Estado because "M" sorts before "s", and PERPROCESOS precedes
    ''' PERPROCESOSEXP because it is a prefix of it.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="UsuarioSistema", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    Public Class UsuarioSistema
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CargoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EMPRESAAField As String
        
        ''' <summary>
        ''' An Integer member absent from the message reads as 0, the same as an explicit 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EstadoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IDKATIOSField As String
        
        ''' <summary>
        ''' Absent means False, so a False value here cannot be told apart from a missing element.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private MISMOUSUARIOField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDOCField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NIVEL1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NIVEL2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NIVEL3Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NOMBREEMPRESAAField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NOMBREOFICINAField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NOMBREPERFILField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NOMBRESField As String
        
        ''' <summary>
        ''' Stored as a 64-bit Long; an absent OFICINA reads as 0.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OFICINAField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PERDOCUMENTOSField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PEREXPORTARField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PERIMPORTARField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PERMENUField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PERPROCESOSField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PERPROCESOSEXPField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDOCField As String
        
        ''' <summary>
        ''' Kept as an ordinary String. If it holds markup, the serializer escapes it as text rather
        ''' than embedding it as child elements, so readers must parse it themselves.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLPROCESOSField As String
        
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Cargo() As String
            Get
                Return Me.CargoField
            End Get
            Set
                ' Same reference-based test as every String setter in these classes; see
                ' DetallePuente.Ctivo for the Nothing and empty-string cases.
                If (Object.ReferenceEquals(Me.CargoField, value) <> true) Then
                    Me.CargoField = value
                    Me.RaisePropertyChanged("Cargo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property EMPRESAA() As String
            Get
                Return Me.EMPRESAAField
            End Get
            Set
                If (Object.ReferenceEquals(Me.EMPRESAAField, value) <> true) Then
                    Me.EMPRESAAField = value
                    Me.RaisePropertyChanged("EMPRESAA")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Estado() As Integer
            Get
                Return Me.EstadoField
            End Get
            Set
                ' Integer.Equals is a plain value test, so assigning the current Estado again
                ' raises nothing.
                If (Me.EstadoField.Equals(value) <> true) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IDKATIOS() As String
            Get
                Return Me.IDKATIOSField
            End Get
            Set
                If (Object.ReferenceEquals(Me.IDKATIOSField, value) <> true) Then
                    Me.IDKATIOSField = value
                    Me.RaisePropertyChanged("IDKATIOS")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property MISMOUSUARIO() As Boolean
            Get
                Return Me.MISMOUSUARIOField
            End Get
            Set
                ' A Boolean only notifies when it actually flips; setting True over True is
                ' skipped.
                If (Me.MISMOUSUARIOField.Equals(value) <> true) Then
                    Me.MISMOUSUARIOField = value
                    Me.RaisePropertyChanged("MISMOUSUARIO")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDOC() As String
            Get
                Return Me.NDOCField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NDOCField, value) <> true) Then
                    Me.NDOCField = value
                    Me.RaisePropertyChanged("NDOC")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NIVEL1() As String
            Get
                Return Me.NIVEL1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.NIVEL1Field, value) <> true) Then
                    Me.NIVEL1Field = value
                    Me.RaisePropertyChanged("NIVEL1")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NIVEL2() As String
            Get
                Return Me.NIVEL2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.NIVEL2Field, value) <> true) Then
                    Me.NIVEL2Field = value
                    Me.RaisePropertyChanged("NIVEL2")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NIVEL3() As String
            Get
                Return Me.NIVEL3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.NIVEL3Field, value) <> true) Then
                    Me.NIVEL3Field = value
                    Me.RaisePropertyChanged("NIVEL3")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NOMBREEMPRESAA() As String
            Get
                Return Me.NOMBREEMPRESAAField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NOMBREEMPRESAAField, value) <> true) Then
                    Me.NOMBREEMPRESAAField = value
                    Me.RaisePropertyChanged("NOMBREEMPRESAA")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NOMBREOFICINA() As String
            Get
                Return Me.NOMBREOFICINAField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NOMBREOFICINAField, value) <> true) Then
                    Me.NOMBREOFICINAField = value
                    Me.RaisePropertyChanged("NOMBREOFICINA")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NOMBREPERFIL() As String
            Get
                Return Me.NOMBREPERFILField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NOMBREPERFILField, value) <> true) Then
                    Me.NOMBREPERFILField = value
                    Me.RaisePropertyChanged("NOMBREPERFIL")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NOMBRES() As String
            Get
                Return Me.NOMBRESField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NOMBRESField, value) <> true) Then
                    Me.NOMBRESField = value
                    Me.RaisePropertyChanged("NOMBRES")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OFICINA() As Long
            Get
                Return Me.OFICINAField
            End Get
            Set
                ' Long.Equals compares values, so reassigning the current OFICINA is a no-op with
                ' no event.
                If (Me.OFICINAField.Equals(value) <> true) Then
                    Me.OFICINAField = value
                    Me.RaisePropertyChanged("OFICINA")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PERDOCUMENTOS() As String
            Get
                Return Me.PERDOCUMENTOSField
            End Get
            Set
                ' The PER* members are each plain Strings with independent change events; setting
                ' one never touches or notifies the others.
                If (Object.ReferenceEquals(Me.PERDOCUMENTOSField, value) <> true) Then
                    Me.PERDOCUMENTOSField = value
                    Me.RaisePropertyChanged("PERDOCUMENTOS")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PEREXPORTAR() As String
            Get
                Return Me.PEREXPORTARField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PEREXPORTARField, value) <> true) Then
                    Me.PEREXPORTARField = value
                    Me.RaisePropertyChanged("PEREXPORTAR")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PERIMPORTAR() As String
            Get
                Return Me.PERIMPORTARField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PERIMPORTARField, value) <> true) Then
                    Me.PERIMPORTARField = value
                    Me.RaisePropertyChanged("PERIMPORTAR")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PERMENU() As String
            Get
                Return Me.PERMENUField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PERMENUField, value) <> true) Then
                    Me.PERMENUField = value
                    Me.RaisePropertyChanged("PERMENU")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PERPROCESOS() As String
            Get
                Return Me.PERPROCESOSField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PERPROCESOSField, value) <> true) Then
                    Me.PERPROCESOSField = value
                    Me.RaisePropertyChanged("PERPROCESOS")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PERPROCESOSEXP() As String
            Get
                Return Me.PERPROCESOSEXPField
            End Get
            Set
                If (Object.ReferenceEquals(Me.PERPROCESOSEXPField, value) <> true) Then
                    Me.PERPROCESOSEXPField = value
                    Me.RaisePropertyChanged("PERPROCESOSEXP")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDOC() As String
            Get
                Return Me.TDOCField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TDOCField, value) <> true) Then
                    Me.TDOCField = value
                    Me.RaisePropertyChanged("TDOC")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLPROCESOS() As String
            Get
                Return Me.XMLPROCESOSField
            End Get
            Set
                ' Replacing a large XMLPROCESOS string with an equal copy still counts as a change
                ' under reference comparison and raises the event.
                If (Object.ReferenceEquals(Me.XMLPROCESOSField, value) <> true) Then
                    Me.XMLPROCESOSField = value
                    Me.RaisePropertyChanged("XMLPROCESOS")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Each of the four classes declares its own event and raiser; nothing is shared between
        ''' them, so a listener must subscribe per instance.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Every setter in UsuarioSistema funnels through here after updating its field, so
        ''' handlers always observe the new value when they read the property.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
