' Declares the data contracts for a Proyecto record and three derived records, ProyPagosF,
' ProyCompra and ProyNovedadV2, all in one PrisaDex contract namespace so their XML names match.
' Each property wraps a private field. Its setter stores a value only when it differs from the
' stored one, then calls RaisePropertyChanged, which is defined once on Proyecto. One
' PropertyChanged event therefore reports changes to base and derived members alike.
' DataContractSerializer reads and writes the DataMember properties, and the Serializable and
' OptionalField markings serve field-based formatters. Unknown incoming elements are kept in
' ExtensionData.
Imports System.Runtime.Serialization

Namespace SRVLorrinix7

    ''' <summary>
    ''' Adds members to the Proyecto contract. Proyecto lists this type as a KnownType, so an
    ''' instance can travel where a Proyecto is declared and is written with a type marker naming
    ''' ProyPagosF. Its NDocFondeador and TDocFondeador are separate from the base NDocF and TDocF,
    ''' so setting one pair leaves the other unchanged.
    ''' </summary>
    <System.Serializable()> _
    <System.Diagnostics.DebuggerStepThrough()> _
    <DataContract(Name:="ProyPagosF", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
    Public Class ProyPagosF
        Inherits Proyecto

        ''' <summary>
        ''' OptionalField lets a field-based formatter load a stream that lacks this field. The
        ''' field then keeps its default: Nothing for strings, 0 for numbers and Date.MinValue for
        ''' dates.
        ''' </summary>
        <OptionalField()> _
        Private NDocFondeadorField As String

        <OptionalField()> _
        Private TDocFondeadorField As String

        <OptionalField()> _
        Private excluidasField As String

        ''' <summary>
        ''' An absent or never-set fechaPago reads as Date.MinValue, so callers cannot tell a
        ''' missing date from one explicitly set to that value.
        ''' </summary>
        <OptionalField()> _
        Private fechaPagoField As Date

        <OptionalField()> _
        Private noExcluidasField As Integer

        <OptionalField()> _
        Private noIncluidasField As Integer

        <OptionalField()> _
        Private valorTotalExcluidasField As Double

        <OptionalField()> _
        Private valorTotalIncluidasField As Double

        <DataMember()> _
        Public Property NDocFondeador() As String
            Get
                Return Me.NDocFondeadorField
            End Get
            Set(ByVal value As String)
                ' The test compares references, not text. An equal string held in a different
                ' instance still overwrites the field and raises PropertyChanged, while the same
                ' instance, or Nothing assigned over Nothing, does neither.
                If (Object.ReferenceEquals(Me.NDocFondeadorField, value) <> True) Then
                    Me.NDocFondeadorField = value
                    Me.RaisePropertyChanged("NDocFondeador")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property TDocFondeador() As String
            Get
                Return Me.TDocFondeadorField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.TDocFondeadorField, value) <> True) Then
                    Me.TDocFondeadorField = value
                    Me.RaisePropertyChanged("TDocFondeador")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property excluidas() As String
            Get
                Return Me.excluidasField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.excluidasField, value) <> True) Then
                    Me.excluidasField = value
                    Me.RaisePropertyChanged("excluidas")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property fechaPago() As Date
            Get
                Return Me.fechaPagoField
            End Get
            Set(ByVal value As Date)
                ' Date.Equals compares ticks only. A value that differs from the stored one only
                ' in its Kind, for example 10:00 Local against 10:00 Utc, counts as equal and is
                ' not stored.
                If (Me.fechaPagoField.Equals(value) <> True) Then
                    Me.fechaPagoField = value
                    Me.RaisePropertyChanged("fechaPago")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property noExcluidas() As Integer
            Get
                Return Me.noExcluidasField
            End Get
            Set(ByVal value As Integer)
                ' Integers compare by value. Setting noExcluidas from 3 to 3 is ignored, while
                ' setting it from 3 to 4 stores 4 and raises one notification named "noExcluidas".
                If (Me.noExcluidasField.Equals(value) <> True) Then
                    Me.noExcluidasField = value
                    Me.RaisePropertyChanged("noExcluidas")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property noIncluidas() As Integer
            Get
                Return Me.noIncluidasField
            End Get
            Set(ByVal value As Integer)
                If (Me.noIncluidasField.Equals(value) <> True) Then
                    Me.noIncluidasField = value
                    Me.RaisePropertyChanged("noIncluidas")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property valorTotalExcluidas() As Double
            Get
                Return Me.valorTotalExcluidasField
            End Get
            Set(ByVal value As Double)
                ' Double.Equals treats NaN as equal to NaN, so repeated NaN assignments notify
                ' only once. It also treats 0.0 and -0.0 as equal, so switching between them
                ' stores nothing.
                If (Me.valorTotalExcluidasField.Equals(value) <> True) Then
                    Me.valorTotalExcluidasField = value
                    Me.RaisePropertyChanged("valorTotalExcluidas")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property valorTotalIncluidas() As Double
            Get
                Return Me.valorTotalIncluidasField
            End Get
            Set(ByVal value As Double)
                If (Me.valorTotalIncluidasField.Equals(value) <> True) Then
                    Me.valorTotalIncluidasField = value
                    Me.RaisePropertyChanged("valorTotalIncluidas")
                End If
            End Set
        End Property
    End Class


    ''' <summary>
    ''' Base contract for the derived record types. The KnownType attributes tell
    ''' DataContractSerializer which derived contracts it may accept or emit in place of Proyecto. A
    ''' derived type absent from that list raises a SerializationException when it appears where
    ''' Proyecto is declared.
    ''' </summary>
    <System.Serializable()> _
    <KnownType(GetType(ProyNovedadV2))> _
    <KnownType(GetType(ProyPagosF))> _
    <DataContract(Name:="Proyecto", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
    <KnownType(GetType(ProyCompra))> _
    <KnownType(GetType(ProyVentas))> _
    <System.Diagnostics.DebuggerStepThrough()> _
    Public Class Proyecto
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' NonSerialized keeps the extension data out of field-based formatting.
        ''' DataContractSerializer fills and reads it through the ExtensionData property instead.
        ''' </summary>
        <System.NonSerialized()> _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        <OptionalField()> _
        Private CodCtivoField As Integer

        <OptionalField()> _
        Private CtivoField As String

        <OptionalField()> _
        Private EstadoField As String

        <OptionalField()> _
        Private EstadoAField As String

        <OptionalField()> _
        Private EstadoGeneralField As String

        <OptionalField()> _
        Private EstadoPField As String

        <OptionalField()> _
        Private EstadoPAField As String

        <OptionalField()> _
        Private FCreacionField As Date

        <OptionalField()> _
        Private IdLorrinixField As String

        <OptionalField()> _
        Private NDocFField As String

        <OptionalField()> _
        Private NoOperacionesField As String

        <OptionalField()> _
        Private NombreField As String

        <OptionalField()> _
        Private TDocFField As String

        ''' <summary>
        ''' On deserialization, DataContractSerializer stores here any elements that match no
        ''' DataMember of the actual type. On serialization it writes them out again, so a record
        ''' passing through this code keeps members it does not declare.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal value As System.Runtime.Serialization.ExtensionDataObject)
                ' Unlike the DataMember setters, this one assigns unconditionally and raises no
                ' PropertyChanged.
                Me.extensionDataField = value
            End Set
        End Property

        ''' <summary>
        ''' A DataMember without Name or Order uses the property name, case included, as its element
        ''' name. The serializer writes base-class members in alphabetical order before any
        ''' derived-class members.
        ''' </summary>
        <DataMember()> _
        Public Property CodCtivo() As Integer
            Get
                Return Me.CodCtivoField
            End Get
            Set(ByVal value As Integer)
                If (Me.CodCtivoField.Equals(value) <> True) Then
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set(ByVal value As String)
                ' Ctivo and CodCtivo are independent fields, so setting one neither updates nor
                ' checks the other.
                If (Object.ReferenceEquals(Me.CtivoField, value) <> True) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Estado() As String
            Get
                Return Me.EstadoField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.EstadoField, value) <> True) Then
                    Me.EstadoField = value
                    Me.RaisePropertyChanged("Estado")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property EstadoA() As String
            Get
                Return Me.EstadoAField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.EstadoAField, value) <> True) Then
                    Me.EstadoAField = value
                    Me.RaisePropertyChanged("EstadoA")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property EstadoGeneral() As String
            Get
                Return Me.EstadoGeneralField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.EstadoGeneralField, value) <> True) Then
                    Me.EstadoGeneralField = value
                    Me.RaisePropertyChanged("EstadoGeneral")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property EstadoP() As String
            Get
                Return Me.EstadoPField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.EstadoPField, value) <> True) Then
                    Me.EstadoPField = value
                    Me.RaisePropertyChanged("EstadoP")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property EstadoPA() As String
            Get
                Return Me.EstadoPAField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.EstadoPAField, value) <> True) Then
                    Me.EstadoPAField = value
                    Me.RaisePropertyChanged("EstadoPA")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property FCreacion() As Date
            Get
                Return Me.FCreacionField
            End Get
            Set(ByVal value As Date)
                ' For a fresh instance, assigning Date.MinValue raises nothing, because the field
                ' already holds that default.
                If (Me.FCreacionField.Equals(value) <> True) Then
                    Me.FCreacionField = value
                    Me.RaisePropertyChanged("FCreacion")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property IdLorrinix() As String
            Get
                Return Me.IdLorrinixField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.IdLorrinixField, value) <> True) Then
                    Me.IdLorrinixField = value
                    Me.RaisePropertyChanged("IdLorrinix")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property NDocF() As String
            Get
                Return Me.NDocFField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.NDocFField, value) <> True) Then
                    Me.NDocFField = value
                    Me.RaisePropertyChanged("NDocF")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property NoOperaciones() As String
            Get
                Return Me.NoOperacionesField
            End Get
            Set(ByVal value As String)
                ' The value is held as a String, so it is stored as given, with no numeric parsing
                ' or range check.
                If (Object.ReferenceEquals(Me.NoOperacionesField, value) <> True) Then
                    Me.NoOperacionesField = value
                    Me.RaisePropertyChanged("NoOperaciones")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Nombre() As String
            Get
                Return Me.NombreField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.NombreField, value) <> True) Then
                    Me.NombreField = value
                    Me.RaisePropertyChanged("Nombre")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property TDocF() As String
            Get
                Return Me.TDocFField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.TDocFField, value) <> True) Then
                    Me.TDocFField = value
                    Me.RaisePropertyChanged("TDocF")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Declared only on Proyecto. VB lets only the declaring class use RaiseEvent, so derived
        ''' classes reach this event through RaisePropertyChanged.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected so the derived setters can notify. The argument is a literal property name, so
        ''' renaming a property without changing its literal would send listeners the old name.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' RaiseEvent does nothing when no handler is attached, so setters work before anyone
            ' subscribes. Handlers run synchronously on the calling thread, after the field
            ' already holds the new value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' Extends Proyecto with its own members, including an array of ProyCompraDetalle entries. Like
    ''' ProyPagosF, it keeps NDocFondeador and TDocFondeador apart from the base NDocF and TDocF.
    ''' </summary>
    <System.Serializable()> _
    <DataContract(Name:="ProyCompra", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    <System.Diagnostics.DebuggerStepThrough()> _
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
    Public Class ProyCompra
        Inherits Proyecto

        <OptionalField()> _
        Private AnualidadField As Integer

        ''' <summary>
        ''' The getter hands out this array reference itself. A caller who changes its elements
        ''' alters this object without any PropertyChanged.
        ''' </summary>
        <OptionalField()> _
        Private DetalleField() As ProyCompraDetalle

        <OptionalField()> _
        Private FCompraField As Date

        <OptionalField()> _
        Private FhabilesField As Boolean

        <OptionalField()> _
        Private IdCuentaDestinoField As Integer

        <OptionalField()> _
        Private NDocFondeadorField As String

        <OptionalField()> _
        Private ObservacionField As String

        <OptionalField()> _
        Private PTasaField As Double

        <OptionalField()> _
        Private SubEstadoField As String

        <OptionalField()> _
        Private TDocFondeadorField As String

        <OptionalField()> _
        Private TasaActualVentaField As Boolean

        <OptionalField()> _
        Private ValorAnualidadField As Integer

        <OptionalField()> _
        Private ValorCompraField As Double

        <DataMember()> _
        Public Property Anualidad() As Integer
            Get
                Return Me.AnualidadField
            End Get
            Set(ByVal value As Integer)
                If (Me.AnualidadField.Equals(value) <> True) Then
                    Me.AnualidadField = value
                    Me.RaisePropertyChanged("Anualidad")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Detalle() As ProyCompraDetalle()
            Get
                Return Me.DetalleField
            End Get
            Set(ByVal value As ProyCompraDetalle())
                ' Only a different array instance counts as a change. A new array with identical
                ' contents still notifies, and Nothing assigned over an existing array notifies
                ' once.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property FCompra() As Date
            Get
                Return Me.FCompraField
            End Get
            Set(ByVal value As Date)
                If (Me.FCompraField.Equals(value) <> True) Then
                    Me.FCompraField = value
                    Me.RaisePropertyChanged("FCompra")
                End If
            End Set
        End Property

        ''' <summary>
        ''' A missing member leaves Fhabiles False, so an absent value and an explicit False look
        ''' the same to callers.
        ''' </summary>
        <DataMember()> _
        Public Property Fhabiles() As Boolean
            Get
                Return Me.FhabilesField
            End Get
            Set(ByVal value As Boolean)
                If (Me.FhabilesField.Equals(value) <> True) Then
                    Me.FhabilesField = value
                    Me.RaisePropertyChanged("Fhabiles")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property IdCuentaDestino() As Integer
            Get
                Return Me.IdCuentaDestinoField
            End Get
            Set(ByVal value As Integer)
                If (Me.IdCuentaDestinoField.Equals(value) <> True) Then
                    Me.IdCuentaDestinoField = value
                    Me.RaisePropertyChanged("IdCuentaDestino")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property NDocFondeador() As String
            Get
                Return Me.NDocFondeadorField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.NDocFondeadorField, value) <> True) Then
                    Me.NDocFondeadorField = value
                    Me.RaisePropertyChanged("NDocFondeador")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Observacion() As String
            Get
                Return Me.ObservacionField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.ObservacionField, value) <> True) Then
                    Me.ObservacionField = value
                    Me.RaisePropertyChanged("Observacion")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property PTasa() As Double
            Get
                Return Me.PTasaField
            End Get
            Set(ByVal value As Double)
                ' PTasa follows the Double rules noted on ProyPagosF: NaN repeats and a sign
                ' change on zero are not treated as changes.
                If (Me.PTasaField.Equals(value) <> True) Then
                    Me.PTasaField = value
                    Me.RaisePropertyChanged("PTasa")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property SubEstado() As String
            Get
                Return Me.SubEstadoField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.SubEstadoField, value) <> True) Then
                    Me.SubEstadoField = value
                    Me.RaisePropertyChanged("SubEstado")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property TDocFondeador() As String
            Get
                Return Me.TDocFondeadorField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.TDocFondeadorField, value) <> True) Then
                    Me.TDocFondeadorField = value
                    Me.RaisePropertyChanged("TDocFondeador")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property TasaActualVenta() As Boolean
            Get
                Return Me.TasaActualVentaField
            End Get
            Set(ByVal value As Boolean)
                ' TasaActualVenta is a Boolean, so only a flip between True and False is stored
                ' and notified.
                If (Me.TasaActualVentaField.Equals(value) <> True) Then
                    Me.TasaActualVentaField = value
                    Me.RaisePropertyChanged("TasaActualVenta")
                End If
            End Set
        End Property

        ''' <summary>
        ''' ValorAnualidad is an Integer while ValorCompra is a Double, so only ValorCompra can hold
        ''' fractional amounts.
        ''' </summary>
        <DataMember()> _
        Public Property ValorAnualidad() As Integer
            Get
                Return Me.ValorAnualidadField
            End Get
            Set(ByVal value As Integer)
                If (Me.ValorAnualidadField.Equals(value) <> True) Then
                    Me.ValorAnualidadField = value
                    Me.RaisePropertyChanged("ValorAnualidad")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property ValorCompra() As Double
            Get
                Return Me.ValorCompraField
            End Get
            Set(ByVal value As Double)
                If (Me.ValorCompraField.Equals(value) <> True) Then
                    Me.ValorCompraField = value
                    Me.RaisePropertyChanged("ValorCompra")
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Another derived contract of Proyecto. Its Detalle holds ProyNovedadDetalle entries, a
    ''' different element type from ProyCompra.Detalle, so code reading Detalle through a Proyecto
    ''' reference must first test the actual record type.
    ''' </summary>
    <System.Serializable()> _
    <System.Diagnostics.DebuggerStepThrough()> _
    <DataContract(Name:="ProyNovedadV2", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")> _
    <System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
    Public Class ProyNovedadV2
        Inherits Proyecto

        <OptionalField()> _
        Private DetalleField() As ProyNovedadDetalle

        <OptionalField()> _
        Private NombrePagaduriaField As String

        ''' <summary>
        ''' Pagaduria and NombrePagaduria are separate members, and nothing here keeps them
        ''' consistent with each other.
        ''' </summary>
        <OptionalField()> _
        Private PagaduriaField As Integer

        <OptionalField()> _
        Private ValorNovedadField As Double

        <DataMember()> _
        Public Property Detalle() As ProyNovedadDetalle()
            Get
                Return Me.DetalleField
            End Get
            Set(ByVal value As ProyNovedadDetalle())
                ' As in ProyCompra, only a new array instance notifies, and element edits through
                ' the returned array go unreported.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property NombrePagaduria() As String
            Get
                Return Me.NombrePagaduriaField
            End Get
            Set(ByVal value As String)
                If (Object.ReferenceEquals(Me.NombrePagaduriaField, value) <> True) Then
                    Me.NombrePagaduriaField = value
                    Me.RaisePropertyChanged("NombrePagaduria")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property Pagaduria() As Integer
            Get
                Return Me.PagaduriaField
            End Get
            Set(ByVal value As Integer)
                If (Me.PagaduriaField.Equals(value) <> True) Then
                    Me.PagaduriaField = value
                    Me.RaisePropertyChanged("Pagaduria")
                End If
            End Set
        End Property

        <DataMember()> _
        Public Property ValorNovedad() As Double
            Get
                Return Me.ValorNovedadField
            End Get
            Set(ByVal value As Double)
                ' Each assignment raises at most one notification. Changing ValorNovedad from
                ' 100.5 to 200 stores 200 and reports "ValorNovedad", and a second assignment of
                ' 200 reports nothing.
                If (Me.ValorNovedadField.Equals(value) <> True) Then
                    Me.ValorNovedadField = value
                    Me.RaisePropertyChanged("ValorNovedad")
                End If
            End Set
        End Property
    End Class
End Namespace
