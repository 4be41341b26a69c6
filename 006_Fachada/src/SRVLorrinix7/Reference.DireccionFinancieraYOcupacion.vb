' Three data contracts carry an address, a financial profile and an occupation record between this
' program and a remote service through the DataContractSerializer. Each class keeps one private
' backing field per value and exposes it through a DataMember property. The property's setter
' stores the new value and raises PropertyChanged only when its comparison says the value differs.
' Each class also keeps any incoming elements it does not recognise in ExtensionData, so a read,
' change and re-send passes them back unchanged. The classes share no state and need no call
' order. During deserialization the serializer assigns through these same setters, but on a fresh
' instance that nobody has subscribed to yet, so those events reach no handler.
Imports System.Runtime.Serialization

Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The Name and Namespace in DataContract, not the VB class name, identify this type on the
    ''' wire, so changing either makes the XML no longer match what the service sends or expects.
    ''' Serializable also allows field-based formatters, which read and write the private fields
    ''' directly instead of the properties.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Direccion", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Direccion
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' NonSerialized keeps the extension bag out of field-based serialization. The
        ''' DataContractSerializer reaches it through IExtensibleDataObject instead. It stays
        ''' Nothing until a read meets elements that no DataMember matches.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets a field-based formatter read a stream that lacks this field, leaving
        ''' it Nothing instead of failing. Every backing field in these classes carries the same
        ''' attribute for the same reason.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private BarrioField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodCiudadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodEstadoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DocDaneField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Linea1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private Linea2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PaisField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TelefonoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        ''' <summary>
        ''' The lowercase name is used as it stands. A DataMember without a Name takes the property
        ''' name, so the XML element is contrato. Ordinal sorting puts lowercase letters after
        ''' uppercase, which makes it the last element of this contract.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private contratoField As String
        
        ''' <summary>
        ''' There is no change check and no event here. Browsable(false) hides the property from
        ''' designer property grids. Keeping the same instance and serializing it again writes the
        ''' unrecognised elements back out.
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
        ''' No DataMember in this class sets Order, so the serializer writes the members in ordinal
        ''' alphabetical order: Barrio, CodCiudad, CodEstado, DocDane, Linea1, Linea2, Pais,
        ''' Telefono, Tipo, contrato. A new property is slotted in by its name and can shift where
        ''' later elements appear.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Barrio() As String
            Get
                Return Me.BarrioField
            End Get
            Set
                ' ReferenceEquals compares string instances, not their text. Assigning Nothing
                ' over Nothing, or the very same instance again, raises nothing. Two separately
                ' built strings with the same characters count as different, so the field is
                ' replaced and the event fires anyway. Every String setter in these classes
                ' follows this rule.
                If (Object.ReferenceEquals(Me.BarrioField, value) <> true) Then
                    Me.BarrioField = value
                    ' The field is assigned before the event is raised, so a handler that reads
                    ' the property back sees the new value.
                    Me.RaisePropertyChanged("Barrio")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodCiudad() As String
            Get
                Return Me.CodCiudadField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CodCiudadField, value) <> true) Then
                    Me.CodCiudadField = value
                    Me.RaisePropertyChanged("CodCiudad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodEstado() As String
            Get
                Return Me.CodEstadoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CodEstadoField, value) <> true) Then
                    Me.CodEstadoField = value
                    Me.RaisePropertyChanged("CodEstado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property DocDane() As String
            Get
                Return Me.DocDaneField
            End Get
            Set
                ' Any text, including Nothing or an empty string, is stored as given. No String
                ' setter in these classes checks length or format.
                If (Object.ReferenceEquals(Me.DocDaneField, value) <> true) Then
                    Me.DocDaneField = value
                    Me.RaisePropertyChanged("DocDane")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Linea1() As String
            Get
                Return Me.Linea1Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Linea1Field, value) <> true) Then
                    Me.Linea1Field = value
                    Me.RaisePropertyChanged("Linea1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Linea2() As String
            Get
                Return Me.Linea2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.Linea2Field, value) <> true) Then
                    Me.Linea2Field = value
                    Me.RaisePropertyChanged("Linea2")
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
        Public Property contrato() As String
            Get
                Return Me.contratoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.contratoField, value) <> true) Then
                    Me.contratoField = value
                    Me.RaisePropertyChanged("contrato")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Handlers run synchronously inside the setter on the caller's thread. An exception thrown
        ''' by a handler reaches the code that assigned the property after the field has already
        ''' changed.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The method is Protected, so a derived class can raise notifications for its own members.
        ''' The name passed must match the property name exactly, or listeners that filter by name
        ''' will ignore it.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' VB's RaiseEvent does nothing when no handler is attached, so no Nothing check is
            ' needed before raising.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' Most values here are Decimal, a value type whose default is zero. An amount that was never
    ''' set therefore looks the same as a real zero. DataMember's EmitDefaultValue is true by
    ''' default, so those zeros are still written to the XML.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="IFinanciera", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class IFinanciera
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' For a Decimal backing field, OptionalField means a stream without it leaves the amount
        ''' at zero.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActivosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ArrendamientosField As Decimal
        
        ''' <summary>
        ''' This is the one String in the class, so its setter compares by reference like the
        ''' address fields rather than by value like the amounts around it.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DeclaracionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GGFamiliaresField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GOCuotasField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GOGastosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private GastosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private HonorariosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IFinancierosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IGCVehiculoField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IGTCField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IGastosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IngresosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OtrosIngresosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private OtrosPasivosField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PasivosField As Decimal
        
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
        ''' The ordinal alphabetical order for this class is Activos, Arrendamientos, Declaracion,
        ''' GGFamiliares, GOCuotas, GOGastos, Gastos, Honorarios, IFinancieros, IGCVehiculo, IGTC,
        ''' IGastos, Ingresos, OtrosIngresos, OtrosPasivos, Pasivos. GOGastos precedes Gastos and
        ''' IGTC precedes IGastos because uppercase letters sort before lowercase ones.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Activos() As Decimal
            Get
                Return Me.ActivosField
            End Get
            Set
                ' Decimal.Equals compares numeric value and ignores scale. With 1.5 stored,
                ' assigning 1.50 tests equal, so the field keeps 1.5, the extra scale is dropped
                ' and no event fires. Assigning 2 tests unequal, so 2 is stored and Activos is
                ' raised. All Decimal setters here behave this way.
                If (Me.ActivosField.Equals(value) <> true) Then
                    Me.ActivosField = value
                    Me.RaisePropertyChanged("Activos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Arrendamientos() As Decimal
            Get
                Return Me.ArrendamientosField
            End Get
            Set
                If (Me.ArrendamientosField.Equals(value) <> true) Then
                    Me.ArrendamientosField = value
                    Me.RaisePropertyChanged("Arrendamientos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Declaracion() As String
            Get
                Return Me.DeclaracionField
            End Get
            Set
                ' This uses the reference comparison described for the String setters, not the
                ' value comparison the Decimal setters use.
                If (Object.ReferenceEquals(Me.DeclaracionField, value) <> true) Then
                    Me.DeclaracionField = value
                    Me.RaisePropertyChanged("Declaracion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GGFamiliares() As Decimal
            Get
                Return Me.GGFamiliaresField
            End Get
            Set
                If (Me.GGFamiliaresField.Equals(value) <> true) Then
                    Me.GGFamiliaresField = value
                    Me.RaisePropertyChanged("GGFamiliares")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GOCuotas() As Decimal
            Get
                Return Me.GOCuotasField
            End Get
            Set
                If (Me.GOCuotasField.Equals(value) <> true) Then
                    Me.GOCuotasField = value
                    Me.RaisePropertyChanged("GOCuotas")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property GOGastos() As Decimal
            Get
                Return Me.GOGastosField
            End Get
            Set
                If (Me.GOGastosField.Equals(value) <> true) Then
                    Me.GOGastosField = value
                    Me.RaisePropertyChanged("GOGastos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Gastos() As Decimal
            Get
                Return Me.GastosField
            End Get
            Set
                If (Me.GastosField.Equals(value) <> true) Then
                    Me.GastosField = value
                    Me.RaisePropertyChanged("Gastos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Honorarios() As Decimal
            Get
                Return Me.HonorariosField
            End Get
            Set
                If (Me.HonorariosField.Equals(value) <> true) Then
                    Me.HonorariosField = value
                    Me.RaisePropertyChanged("Honorarios")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IFinancieros() As Decimal
            Get
                Return Me.IFinancierosField
            End Get
            Set
                ' The stored amount is written to the XML as it is. No setter in this class checks
                ' sign or range, so negative amounts pass through unchanged.
                If (Me.IFinancierosField.Equals(value) <> true) Then
                    Me.IFinancierosField = value
                    Me.RaisePropertyChanged("IFinancieros")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IGCVehiculo() As Decimal
            Get
                Return Me.IGCVehiculoField
            End Get
            Set
                If (Me.IGCVehiculoField.Equals(value) <> true) Then
                    Me.IGCVehiculoField = value
                    Me.RaisePropertyChanged("IGCVehiculo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IGTC() As Decimal
            Get
                Return Me.IGTCField
            End Get
            Set
                If (Me.IGTCField.Equals(value) <> true) Then
                    Me.IGTCField = value
                    Me.RaisePropertyChanged("IGTC")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IGastos() As Decimal
            Get
                Return Me.IGastosField
            End Get
            Set
                If (Me.IGastosField.Equals(value) <> true) Then
                    Me.IGastosField = value
                    Me.RaisePropertyChanged("IGastos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ingresos() As Decimal
            Get
                Return Me.IngresosField
            End Get
            Set
                ' Ingresos sorts after every IG member because the lowercase n comes after G.
                If (Me.IngresosField.Equals(value) <> true) Then
                    Me.IngresosField = value
                    Me.RaisePropertyChanged("Ingresos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OtrosIngresos() As Decimal
            Get
                Return Me.OtrosIngresosField
            End Get
            Set
                If (Me.OtrosIngresosField.Equals(value) <> true) Then
                    Me.OtrosIngresosField = value
                    Me.RaisePropertyChanged("OtrosIngresos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property OtrosPasivos() As Decimal
            Get
                Return Me.OtrosPasivosField
            End Get
            Set
                If (Me.OtrosPasivosField.Equals(value) <> true) Then
                    Me.OtrosPasivosField = value
                    Me.RaisePropertyChanged("OtrosPasivos")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Pasivos() As Decimal
            Get
                Return Me.PasivosField
            End Get
            Set
                ' Pasivos is the last element this contract writes, since it sorts after
                ' OtrosPasivos.
                If (Me.PasivosField.Equals(value) <> true) Then
                    Me.PasivosField = value
                    Me.RaisePropertyChanged("Pasivos")
                End If
            End Set
        End Property
        
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    ''' <summary>
    ''' The occupation record mixes String members with one Date. Each kind uses a different change
    ''' check in its setter, so the same assignment can notify in one case and not in the other.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="IOcupacion", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class IOcupacion
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ActividadField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CargoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmailField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private EmpresaField As String
        
        ''' <summary>
        ''' A stream without this field leaves it at the default Date value, with Kind Unspecified.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaIField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NivelEField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProfesionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoOField As String
        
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
        ''' The ordinal order for this class is Actividad, Cargo, Email, Empresa, FechaI, NivelE,
        ''' Profesion, TipoO. Email precedes Empresa because a sorts before p.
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
        Public Property Cargo() As String
            Get
                Return Me.CargoField
            End Get
            Set
                If (Object.ReferenceEquals(Me.CargoField, value) <> true) Then
                    Me.CargoField = value
                    Me.RaisePropertyChanged("Cargo")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The address text is stored as given, with no format check, and it is notified by the
        ''' same reference rule as the other String setters.
        ''' </summary>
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
        
        ''' <summary>
        ''' The serializer writes the Date with its Kind. A stored Local, Utc or Unspecified value
        ''' can therefore come back from the service as a different instant once time zones are
        ''' applied.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaI() As Date
            Get
                Return Me.FechaIField
            End Get
            Set
                ' DateTime.Equals compares ticks only and ignores Kind. Assigning a value with the
                ' same ticks as the stored one but a different Kind tests equal, so the old Kind
                ' is kept and no event fires.
                If (Me.FechaIField.Equals(value) <> true) Then
                    Me.FechaIField = value
                    Me.RaisePropertyChanged("FechaI")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NivelE() As String
            Get
                Return Me.NivelEField
            End Get
            Set
                If (Object.ReferenceEquals(Me.NivelEField, value) <> true) Then
                    Me.NivelEField = value
                    Me.RaisePropertyChanged("NivelE")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Profesion() As String
            Get
                Return Me.ProfesionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ProfesionField, value) <> true) Then
                    Me.ProfesionField = value
                    Me.RaisePropertyChanged("Profesion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoO() As String
            Get
                Return Me.TipoOField
            End Get
            Set
                If (Object.ReferenceEquals(Me.TipoOField, value) <> true) Then
                    Me.TipoOField = value
                    Me.RaisePropertyChanged("TipoO")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The event fires once per effective change. It does not fire for ExtensionData or for
        ''' values the comparison treats as equal.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' This mirrors the helper in the other two classes. Each class raises events only for
        ''' itself, and nothing is forwarded between the three types.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
End Namespace
