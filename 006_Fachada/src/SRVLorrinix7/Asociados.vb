' Holds an associate record as a data contract that extends Persona with five decimal slots, five
' string slots and a decimal type code. These values are exchanged with the service under the
' PrisaDex namespace. Each setter compares the incoming value with its backing field. Only when
' the two differ does it store the value and call Persona's protected RaisePropertyChanged with
' the property's name, so listeners see one event per real change. Unknown elements, the event
' itself and the inherited members all come from Persona, and Persona's members are written before
' the ones declared here.
Imports System.ServiceModel
Namespace SRVLorrinix7
''' <summary>
''' The explicit contract Name and Namespace, not the VB class name, fix the XML names on the wire.
''' Renaming the class therefore leaves the contract unchanged, while editing either string breaks
''' agreement with the other side. Persona lists this class as a known type, which lets it travel
''' wherever a Persona is declared.
''' </summary>
<Global.System.SerializableAttribute(),
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
 Global.System.Runtime.Serialization.DataContractAttribute(Name:="Asociados", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
 Global.System.Diagnostics.DebuggerStepThroughAttribute()>
Public Class Asociados
    Inherits Persona
    ''' <summary>
    ''' OptionalField lets the [Serializable] formatter path read streams that lack this field,
    ''' leaving it at the Decimal default 0 instead of failing. The same holds for each field below.
    ''' DataContractSerializer ignores this attribute and works through the DataMember on the
    ''' property.
    ''' </summary>
    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DN1Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DN2Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DN3Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DN4Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DN5Field As Decimal

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DS1Field As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DS2Field As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DS3Field As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DS4Field As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private DS5Field As String

    <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
    Private TipoAsociadoField As Decimal

    ''' <summary>
    ''' DataMember without a Name puts the property name DN1 on the wire. With no Order set, this
    ''' class's members are written in name order after all of Persona's members: DN1 through DS5,
    ''' then TipoAsociado.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DN1() As Decimal
        Get
            Return Me.DN1Field
        End Get
        Set
            ' Decimal.Equals compares numeric value, not scale. Setting 1.0 while the field holds
            ' 1.00 counts as equal, so nothing is raised and the stored 1.00 keeps its scale.
            If (Not (Me.DN1Field.Equals(value) = True)) Then
                Me.DN1Field = value
                ' The string must match the property name exactly. A typo still compiles, but
                ' listeners bound to DN1 would never refresh.
                Me.RaisePropertyChanged("DN1")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DN2() As Decimal
        Get
            Return Me.DN2Field
        End Get
        Set
            If (Not (Me.DN2Field.Equals(value) = True)) Then
                Me.DN2Field = value
                Me.RaisePropertyChanged("DN2")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DN3() As Decimal
        Get
            Return Me.DN3Field
        End Get
        Set
            If (Not (Me.DN3Field.Equals(value) = True)) Then
                Me.DN3Field = value
                Me.RaisePropertyChanged("DN3")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DN4() As Decimal
        Get
            Return Me.DN4Field
        End Get
        Set
            If (Not (Me.DN4Field.Equals(value) = True)) Then
                Me.DN4Field = value
                Me.RaisePropertyChanged("DN4")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DN5() As Decimal
        Get
            Return Me.DN5Field
        End Get
        Set
            If (Not (Me.DN5Field.Equals(value) = True)) Then
                Me.DN5Field = value
                Me.RaisePropertyChanged("DN5")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DS1() As String
        Get
            Return Me.DS1Field
        End Get
        Set
            ' Strings are compared by reference identity, not by text. A separately built String
            ' with the same characters is still stored and raises DS1. Assigning the same
            ' instance, or Nothing while the field is already Nothing, raises nothing.
            If (Object.ReferenceEquals(Me.DS1Field, value) <> True) Then
                Me.DS1Field = value
                Me.RaisePropertyChanged("DS1")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DS2() As String
        Get
            Return Me.DS2Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.DS2Field, value) <> True) Then
                Me.DS2Field = value
                Me.RaisePropertyChanged("DS2")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DS3() As String
        Get
            Return Me.DS3Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.DS3Field, value) <> True) Then
                Me.DS3Field = value
                Me.RaisePropertyChanged("DS3")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DS4() As String
        Get
            Return Me.DS4Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.DS4Field, value) <> True) Then
                Me.DS4Field = value
                Me.RaisePropertyChanged("DS4")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property DS5() As String
        Get
            Return Me.DS5Field
        End Get
        Set
            If (Object.ReferenceEquals(Me.DS5Field, value) <> True) Then
                Me.DS5Field = value
                Me.RaisePropertyChanged("DS5")
            End If
        End Set
    End Property

    <Global.System.Runtime.Serialization.DataMemberAttribute()>
    Public Property TipoAsociado() As Decimal
        Get
            Return Me.TipoAsociadoField
        End Get
        Set
            ' A message that omits TipoAsociado leaves the field at 0, which cannot be told apart
            ' from an explicit 0 sent by the other side.
            If (Not (Me.TipoAsociadoField.Equals(value) = True)) Then
                Me.TipoAsociadoField = value
                Me.RaisePropertyChanged("TipoAsociado")
            End If
        End Set
    End Property
End Class
End Namespace
