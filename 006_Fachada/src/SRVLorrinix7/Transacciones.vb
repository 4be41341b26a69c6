' Carries one record of two integers and nine strings between a service and its callers as a data
' contract that works with both the data-contract serializer and binary serialization. Each public
' property reads its private backing field directly. On assignment, a property writes the field
' and raises PropertyChanged only when the new value differs from the stored one. Integers are
' compared by value and strings by reference, so the two kinds of member notify under different
' rules. Members the receiving side does not recognize are kept in ExtensionData, so they survive
' a read-then-write round trip.
Option Strict On
Option Explicit On


Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The contract name and namespace set the element identity on the wire, so changing either
    ''' stops matching with the other endpoint even if the class name stays. Serializable lets
    ''' binary formatting copy the private fields directly, which bypasses the setters and their
    ''' notifications.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Runtime.Serialization.DataContractAttribute(Name:="Transacciones", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),  _
     System.SerializableAttribute()>  _
    Public Class Transacciones
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Left out of binary formatting; it is filled and read only through the data-contract path
        ''' by way of the ExtensionData property.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        ''' <summary>
        ''' OptionalField lets binary deserialization succeed on streams that lack this field,
        ''' leaving it at 0; the string fields below are left at Nothing the same way.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DescripcionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIN1Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIN2Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIN3Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIN4Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PIN5Field As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SiglaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XSLField As String
        
        ''' <summary>
        ''' On read, the serializer stores unrecognized elements here and writes them back on the
        ''' next write; unlike the other setters, this one raises no PropertyChanged.
        ''' </summary>
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                Me.extensionDataField = value
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As Integer
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Integer.Equals compares by value, so assigning 5 over a stored 5 does nothing,
                ' while assigning 6 stores it and raises "Ctivo".
                If (Me.CtivoField.Equals(value) <> true) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Descripcion() As String
            Get
                Return Me.DescripcionField
            End Get
            Set
                ' ReferenceEquals compares instances, not text. A different string object holding
                ' the same characters as the stored one is still stored and still raises
                ' "Descripcion", while Nothing assigned over Nothing raises nothing.
                If (Object.ReferenceEquals(Me.DescripcionField, value) <> true) Then
                    Me.DescripcionField = value
                    Me.RaisePropertyChanged("Descripcion")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Id() As String
            Get
                Return Me.IdField
            End Get
            Set
                ' The same reference rule applies here, so a listener that expects a notification
                ' only when the text changes can receive extra ones for equal Id values.
                If (Object.ReferenceEquals(Me.IdField, value) <> true) Then
                    Me.IdField = value
                    Me.RaisePropertyChanged("Id")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIN1() As String
            Get
                Return Me.PIN1Field
            End Get
            Set
                ' PIN1 through PIN5 are independent fields with identical logic; each setter
                ' raises only its own name.
                If (Object.ReferenceEquals(Me.PIN1Field, value) <> true) Then
                    Me.PIN1Field = value
                    Me.RaisePropertyChanged("PIN1")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIN2() As String
            Get
                Return Me.PIN2Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.PIN2Field, value) <> true) Then
                    Me.PIN2Field = value
                    Me.RaisePropertyChanged("PIN2")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIN3() As String
            Get
                Return Me.PIN3Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.PIN3Field, value) <> true) Then
                    Me.PIN3Field = value
                    Me.RaisePropertyChanged("PIN3")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIN4() As String
            Get
                Return Me.PIN4Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.PIN4Field, value) <> true) Then
                    Me.PIN4Field = value
                    Me.RaisePropertyChanged("PIN4")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PIN5() As String
            Get
                Return Me.PIN5Field
            End Get
            Set
                If (Object.ReferenceEquals(Me.PIN5Field, value) <> true) Then
                    Me.PIN5Field = value
                    Me.RaisePropertyChanged("PIN5")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Sigla() As String
            Get
                Return Me.SiglaField
            End Get
            Set
                If (Object.ReferenceEquals(Me.SiglaField, value) <> true) Then
                    Me.SiglaField = value
                    Me.RaisePropertyChanged("Sigla")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As Integer
            Get
                Return Me.TipoField
            End Get
            Set
                ' Uses the same value comparison as Ctivo. The field starts at 0, so assigning 0
                ' to a new instance raises nothing.
                If (Me.TipoField.Equals(value) <> true) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        <Global.System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XSL() As String
            Get
                Return Me.XSLField
            End Get
            Set
                ' Each setter hard-codes its own property name in the event, so renaming a
                ' property also requires updating that string, or bindings keyed on the old name
                ' stop refreshing.
                If (Object.ReferenceEquals(Me.XSLField, value) <> true) Then
                    Me.XSLField = value
                    Me.RaisePropertyChanged("XSL")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' When there are no subscribers, the RaiseEvent in RaisePropertyChanged does nothing, so
        ''' every setter works with no listener attached.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The sender is this instance and the arguments carry only the property name, not the
            ' old or new value, so a listener must read the property again to see what changed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
