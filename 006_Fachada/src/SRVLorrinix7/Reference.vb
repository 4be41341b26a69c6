' Defines three serializable data-transfer classes for a service data contract: ProyVentas, which
' extends Proyecto and carries an array of ProyVentasDetalle, and the standalone ProyCompraDetalle
' and ProyNovedadDetalle. Each property reads and writes a private backing field. On assignment it
' compares the new value with the stored one and raises change notification only when they differ,
' so bound views react once per real change. Value types are compared with Equals, while strings
' and arrays are compared by reference, which gives the two groups different notions of a change.
' The two standalone classes keep unrecognized incoming XML in ExtensionData so it survives a
' read-then-write round trip, while ProyVentas calls a RaisePropertyChanged it inherits from
' Proyecto.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization

Namespace SRVLorrinix7
    
    ''' <summary>
    ''' The contract Name and Namespace, not the VB class name, identify this type on the wire, so
    ''' the class can be renamed freely but both attribute values must match the peer for messages
    ''' to bind. No Order is set on any member, so the data contract serializer writes Proyecto's
    ''' members first and then these in ordinal name order. The fields below already follow that
    ''' order, which is why lowercase idcuentaDestino comes after every capitalized name.
    ''' </summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ProyVentas", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ProyVentas
        Inherits Proyecto
        
        ''' <summary>
        ''' OptionalField lets a binary formatter read a stream that lacks this field without
        ''' throwing, leaving it at its default. Every field below carries it, so a value missing
        ''' from older data shows up as 0, False, Date.MinValue or Nothing instead of as an error.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AnualidadField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private AplicaAjusteField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuentaFRField As Long
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CuentaFR2Field As Long
        
        ''' <summary>
        ''' Stays Nothing until something assigns an array, so readers must handle both Nothing and
        ''' a zero-length array as "no detail rows".
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private DetalleField() As ProyVentasDetalle
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private F4xmilContField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private F4xmilNegField As Boolean
        
        ''' <summary>
        ''' A Date that is absent from the incoming message stays at Date.MinValue (year 1), so that
        ''' value is the only sign that no date was sent.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FCompraField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FPPagoField As Date
        
        ''' <summary>
        ''' FProceso is text while the other date-like members are Date, so nothing here checks or
        ''' converts its format.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FProcesoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FechaLimiteVTAField As Date
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FhabilesField As Boolean
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private FseguroField As Boolean
        
        ''' <summary>
        ''' A Double holds whole numbers exactly only up to 2^53 (9,007,199,254,740,992), so
        ''' identifiers stored here lose precision beyond that.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdSeguimientoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NDocFondeadorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObservacionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PFR1Field As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PFR2Field As Double
        
        ''' <summary>
        ''' Decimal keeps its scale, so 1.5 and 1.50 are the same value but can print differently
        ''' depending on which one was stored first.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PRetenidaField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PTasaField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProcesoField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProyectoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private PuntosDTFField As Decimal
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TDocFondeadorField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorAnualidadField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorFacialField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorNegociadoField As Double
        
        ''' <summary>
        ''' Declared as Decimal, unlike the Long used for CuentaFR and CuentaFR2, so code that moves
        ''' values between these members needs an explicit conversion under Option Strict.
        ''' </summary>
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private idcuentaDestinoField As Decimal
        
        ''' <summary>
        ''' Without a Name argument the element name is the property name, so renaming any property
        ''' here changes the XML it reads and writes. IsRequired is not set, so a missing element
        ''' leaves the field at its default.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Anualidad() As Integer
            Get
                Return Me.AnualidadField
            End Get
            Set
                ' Integer.Equals compares values, so assigning 5 to a property already holding 5
                ' does nothing and raises no event. Assigning 6 raises exactly one notification.
                If (Me.AnualidadField.Equals(value) <> True) Then
                    Me.AnualidadField = value
                    ' The field is written before the notification, so a handler that reads
                    ' Anualidad inside the event already sees the new value.
                    Me.RaisePropertyChanged("Anualidad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property AplicaAjuste() As Boolean
            Get
                Return Me.AplicaAjusteField
            End Get
            Set
                If (Me.AplicaAjusteField.Equals(value) <> True) Then
                    Me.AplicaAjusteField = value
                    Me.RaisePropertyChanged("AplicaAjuste")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' Long keeps account numbers up to 9,223,372,036,854,775,807 exactly.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CuentaFR() As Long
            Get
                Return Me.CuentaFRField
            End Get
            Set
                If (Me.CuentaFRField.Equals(value) <> True) Then
                    Me.CuentaFRField = value
                    Me.RaisePropertyChanged("CuentaFR")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CuentaFR2() As Long
            Get
                Return Me.CuentaFR2Field
            End Get
            Set
                If (Me.CuentaFR2Field.Equals(value) <> True) Then
                    Me.CuentaFR2Field = value
                    Me.RaisePropertyChanged("CuentaFR2")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The getter hands back the stored array itself, so a caller can replace elements in place
        ''' without the setter running and without any notification.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Detalle() As ProyVentasDetalle()
            Get
                Return Me.DetalleField
            End Get
            Set
                ' Compared by reference, not element by element. Assigning a new array with the
                ' same contents raises Detalle, while assigning the same array instance again
                ' after editing it raises nothing.
                If (Object.ReferenceEquals(Me.DetalleField, value) <> True) Then
                    Me.DetalleField = value
                    Me.RaisePropertyChanged("Detalle")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property F4xmilCont() As Boolean
            Get
                Return Me.F4xmilContField
            End Get
            Set
                If (Me.F4xmilContField.Equals(value) <> True) Then
                    Me.F4xmilContField = value
                    Me.RaisePropertyChanged("F4xmilCont")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property F4xmilNeg() As Boolean
            Get
                Return Me.F4xmilNegField
            End Get
            Set
                If (Me.F4xmilNegField.Equals(value) <> True) Then
                    Me.F4xmilNegField = value
                    Me.RaisePropertyChanged("F4xmilNeg")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' The same compare-then-notify pattern applies to every Date member below.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FCompra() As Date
            Get
                Return Me.FCompraField
            End Get
            Set
                ' DateTime.Equals compares ticks only, so changing a value only in its Kind (local
                ' versus UTC, same ticks) counts as no change. The old Kind is kept and no event
                ' fires.
                If (Me.FCompraField.Equals(value) <> True) Then
                    Me.FCompraField = value
                    Me.RaisePropertyChanged("FCompra")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FPPago() As Date
            Get
                Return Me.FPPagoField
            End Get
            Set
                If (Me.FPPagoField.Equals(value) <> True) Then
                    Me.FPPagoField = value
                    Me.RaisePropertyChanged("FPPago")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FProceso() As String
            Get
                Return Me.FProcesoField
            End Get
            Set
                ' Strings are compared by reference, so a text with equal content but a different
                ' instance, for example one built by concatenation at run time, still raises
                ' FProceso. Assigning Nothing over Nothing raises nothing.
                If (Object.ReferenceEquals(Me.FProcesoField, value) <> True) Then
                    Me.FProcesoField = value
                    Me.RaisePropertyChanged("FProceso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property FechaLimiteVTA() As Date
            Get
                Return Me.FechaLimiteVTAField
            End Get
            Set
                If (Me.FechaLimiteVTAField.Equals(value) <> True) Then
                    Me.FechaLimiteVTAField = value
                    Me.RaisePropertyChanged("FechaLimiteVTA")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fhabiles() As Boolean
            Get
                Return Me.FhabilesField
            End Get
            Set
                If (Me.FhabilesField.Equals(value) <> True) Then
                    Me.FhabilesField = value
                    Me.RaisePropertyChanged("Fhabiles")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Fseguro() As Boolean
            Get
                Return Me.FseguroField
            End Get
            Set
                If (Me.FseguroField.Equals(value) <> True) Then
                    Me.FseguroField = value
                    Me.RaisePropertyChanged("Fseguro")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdSeguimiento() As Double
            Get
                Return Me.IdSeguimientoField
            End Get
            Set
                ' Double.Equals treats NaN as equal to NaN, so storing NaN twice raises only one
                ' notification, even though NaN = NaN is False.
                If (Me.IdSeguimientoField.Equals(value) <> True) Then
                    Me.IdSeguimientoField = value
                    Me.RaisePropertyChanged("IdSeguimiento")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NDocFondeador() As String
            Get
                Return Me.NDocFondeadorField
            End Get
            Set
                ' Reference comparison again: whether this raises an event for equal text depends
                ' on whether the caller reuses the same string instance.
                If (Object.ReferenceEquals(Me.NDocFondeadorField, value) <> True) Then
                    Me.NDocFondeadorField = value
                    Me.RaisePropertyChanged("NDocFondeador")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Observacion() As String
            Get
                Return Me.ObservacionField
            End Get
            Set
                If (Object.ReferenceEquals(Me.ObservacionField, value) <> True) Then
                    Me.ObservacionField = value
                    Me.RaisePropertyChanged("Observacion")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PFR1() As Double
            Get
                Return Me.PFR1Field
            End Get
            Set
                ' PFR1 and PFR2 are set independently; nothing here keeps them consistent with
                ' each other or with CuentaFR and CuentaFR2.
                If (Me.PFR1Field.Equals(value) <> True) Then
                    Me.PFR1Field = value
                    Me.RaisePropertyChanged("PFR1")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PFR2() As Double
            Get
                Return Me.PFR2Field
            End Get
            Set
                If (Me.PFR2Field.Equals(value) <> True) Then
                    Me.PFR2Field = value
                    Me.RaisePropertyChanged("PFR2")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PRetenida() As Decimal
            Get
                Return Me.PRetenidaField
            End Get
            Set
                ' Decimal.Equals compares numeric value, so assigning 1.00 when 1.0 is stored
                ' counts as no change. The field keeps 1.0 and its scale.
                If (Me.PRetenidaField.Equals(value) <> True) Then
                    Me.PRetenidaField = value
                    Me.RaisePropertyChanged("PRetenida")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PTasa() As Double
            Get
                Return Me.PTasaField
            End Get
            Set
                ' Exact Double comparison: 0.1 + 0.2 (0.30000000000000004) differs from a stored
                ' 0.3, so that assignment raises PTasa.
                If (Me.PTasaField.Equals(value) <> True) Then
                    Me.PTasaField = value
                    Me.RaisePropertyChanged("PTasa")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Proceso() As Integer
            Get
                Return Me.ProcesoField
            End Get
            Set
                ' Any Integer is accepted; there is no range check on Proceso.
                If (Me.ProcesoField.Equals(value) <> True) Then
                    Me.ProcesoField = value
                    Me.RaisePropertyChanged("Proceso")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Proyecto() As String
            Get
                Return Me.ProyectoField
            End Get
            Set
                ' Reference comparison, so equal text from a different instance still counts as a
                ' change and raises Proyecto.
                If (Object.ReferenceEquals(Me.ProyectoField, value) <> True) Then
                    Me.ProyectoField = value
                    Me.RaisePropertyChanged("Proyecto")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property PuntosDTF() As Decimal
            Get
                Return Me.PuntosDTFField
            End Get
            Set
                ' Same value-based Decimal comparison as PRetenida, so a change of scale alone
                ' raises no event.
                If (Me.PuntosDTFField.Equals(value) <> True) Then
                    Me.PuntosDTFField = value
                    Me.RaisePropertyChanged("PuntosDTF")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TDocFondeador() As String
            Get
                Return Me.TDocFondeadorField
            End Get
            Set
                ' Free text with no validation; Nothing and an empty string are stored as given
                ' and stay distinct.
                If (Object.ReferenceEquals(Me.TDocFondeadorField, value) <> True) Then
                    Me.TDocFondeadorField = value
                    Me.RaisePropertyChanged("TDocFondeador")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Tipo() As String
            Get
                Return Me.TipoField
            End Get
            Set
                ' Tipo is an unchecked string; any value the peer sends is stored as is.
                If (Object.ReferenceEquals(Me.TipoField, value) <> True) Then
                    Me.TipoField = value
                    Me.RaisePropertyChanged("Tipo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorAnualidad() As Integer
            Get
                Return Me.ValorAnualidadField
            End Get
            Set
                ' An Integer, unlike the Double used for ValorFacial and ValorNegociado, so
                ' assigning a fractional amount needs an explicit conversion under Option Strict,
                ' and CInt rounds half to even (2.5 becomes 2).
                If (Me.ValorAnualidadField.Equals(value) <> True) Then
                    Me.ValorAnualidadField = value
                    Me.RaisePropertyChanged("ValorAnualidad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorFacial() As Double
            Get
                Return Me.ValorFacialField
            End Get
            Set
                ' ValorFacial and ValorNegociado are stored independently; no relation between
                ' them is enforced here.
                If (Me.ValorFacialField.Equals(value) <> True) Then
                    Me.ValorFacialField = value
                    Me.RaisePropertyChanged("ValorFacial")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorNegociado() As Double
            Get
                Return Me.ValorNegociadoField
            End Get
            Set
                ' Exact Double comparison, so any rounding difference in a recomputed amount
                ' raises a notification even if it looks equal on screen.
                If (Me.ValorNegociadoField.Equals(value) <> True) Then
                    Me.ValorNegociadoField = value
                    Me.RaisePropertyChanged("ValorNegociado")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property idcuentaDestino() As Decimal
            Get
                Return Me.idcuentaDestinoField
            End Get
            Set
                ' The event name string must stay spelled exactly as the property, including the
                ' lowercase first letter, or bound listeners will not match it.
                If (Me.idcuentaDestinoField.Equals(value) <> True) Then
                    Me.idcuentaDestinoField = value
                    Me.RaisePropertyChanged("idcuentaDestino")
                End If
            End Set
        End Property
    End Class
    
    '''<summary>
    '''Clase donde se registra todos los trimestres a los que hace aplicar el proyecto de compra para la DIAN
    '''</summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ProyCompraDetalle", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ProyCompraDetalle
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Holds elements the data contract serializer found but did not recognize, so data from a
        ''' newer contract is written back out unchanged. NonSerialized keeps it out of binary
        ''' formatting, so that path drops those extra elements. ProyCompraDetalle derives only from
        ''' Object and implements both interfaces itself.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CantidadTitulosField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodCtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoPrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPrestamoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombrePrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ObservacionField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ProductoPrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private SubEstadoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private VCompraField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorCuotaTotalField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLFlujosField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private XMLTrxField As String
        
        ''' <summary>
        ''' Browsable(False) hides this from property grids. The serializer reads and writes it
        ''' through the interface during serialization.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Assigned without comparison or notification, unlike the data members, because it
                ' is infrastructure rather than a bound value.
                Me.extensionDataField = value
            End Set
        End Property
        
        '''<summary>
        '''Cantidad de T’tulos vendidos para un proyecto de Compra DIAN
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CantidadTitulos() As Integer
            Get
                Return Me.CantidadTitulosField
            End Get
            Set
                ' Integer comparison by value; assigning the same count again raises nothing.
                If (Me.CantidadTitulosField.Equals(value) <> True) Then
                    Me.CantidadTitulosField = value
                    Me.RaisePropertyChanged("CantidadTitulos")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Codigo de la especiede del capital
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodCtivo() As String
            Get
                Return Me.CodCtivoField
            End Get
            Set
                ' Reference comparison, so equal text in a new string instance still raises
                ' CodCtivo.
                If (Object.ReferenceEquals(Me.CodCtivoField, value) <> True) Then
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Ctivo and CodCtivo are stored separately; setting one never updates the other.
                If (Object.ReferenceEquals(Me.CtivoField, value) <> True) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Tipo de activo del Prestamo
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtivoPrestamo() As String
            Get
                Return Me.CtivoPrestamoField
            End Get
            Set
                ' Same reference-based change test as the other string members in this class.
                If (Object.ReferenceEquals(Me.CtivoPrestamoField, value) <> True) Then
                    Me.CtivoPrestamoField = value
                    Me.RaisePropertyChanged("CtivoPrestamo")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Codigo del prestamo
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPrestamo() As Double
            Get
                Return Me.IdPrestamoField
            End Get
            Set
                ' Stored as Double, exact for whole numbers only up to 2^53; Equals also treats
                ' NaN as matching NaN.
                If (Me.IdPrestamoField.Equals(value) <> True) Then
                    Me.IdPrestamoField = value
                    Me.RaisePropertyChanged("IdPrestamo")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Nombre del Prestamo
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombrePrestamo() As String
            Get
                Return Me.NombrePrestamoField
            End Get
            Set
                ' Free text; Nothing and an empty string are stored as given and compare as
                ' different, so switching between them raises an event.
                If (Object.ReferenceEquals(Me.NombrePrestamoField, value) <> True) Then
                    Me.NombrePrestamoField = value
                    Me.RaisePropertyChanged("NombrePrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Observacion() As String
            Get
                Return Me.ObservacionField
            End Get
            Set
                ' Declared separately from ProyVentas.Observacion; the two types share a member
                ' name but no storage.
                If (Object.ReferenceEquals(Me.ObservacionField, value) <> True) Then
                    Me.ObservacionField = value
                    Me.RaisePropertyChanged("Observacion")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Producto del Prestamo
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ProductoPrestamo() As String
            Get
                Return Me.ProductoPrestamoField
            End Get
            Set
                ' Reference comparison, so reassigning an identical string instance raises
                ' nothing.
                If (Object.ReferenceEquals(Me.ProductoPrestamoField, value) <> True) Then
                    Me.ProductoPrestamoField = value
                    Me.RaisePropertyChanged("ProductoPrestamo")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Subestado del Prestamo 
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property SubEstado() As String
            Get
                Return Me.SubEstadoField
            End Get
            Set
                ' No list of allowed values is enforced; any text is accepted.
                If (Object.ReferenceEquals(Me.SubEstadoField, value) <> True) Then
                    Me.SubEstadoField = value
                    Me.RaisePropertyChanged("SubEstado")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Valor de la compra de titulos DEVAL
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property VCompra() As Double
            Get
                Return Me.VCompraField
            End Get
            Set
                ' Exact Double comparison: 0.1 + 0.2 (0.30000000000000004) replacing a stored 0.3
                ' raises VCompra.
                If (Me.VCompraField.Equals(value) <> True) Then
                    Me.VCompraField = value
                    Me.RaisePropertyChanged("VCompra")
                End If
            End Set
        End Property
        
        '''<summary>
        '''Total de la cuota asociad aa la compra de titulos DEVAL
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property ValorCuotaTotal() As Double
            Get
                Return Me.ValorCuotaTotalField
            End Get
            Set
                ' Set independently of VCompra; nothing here derives one amount from the other.
                If (Me.ValorCuotaTotalField.Equals(value) <> True) Then
                    Me.ValorCuotaTotalField = value
                    Me.RaisePropertyChanged("ValorCuotaTotal")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLFlujos() As String
            Get
                ' The getter returns the raw text. No parsing happens in this class, and the
                ' serializer escapes it as ordinary string content.
                Return Me.XMLFlujosField
            End Get
            Set
                ' Compared by reference, so rebuilding the same XML text into a new string raises
                ' XMLFlujos even when no character changed.
                If (Object.ReferenceEquals(Me.XMLFlujosField, value) <> True) Then
                    Me.XMLFlujosField = value
                    Me.RaisePropertyChanged("XMLFlujos")
                End If
            End Set
        End Property
        
        '''<summary>
        '''XML de control Para las transacciones generadas
        '''</summary>
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property XMLTrx() As String
            Get
                Return Me.XMLTrxField
            End Get
            Set
                ' Same reference test as XMLFlujos; the markup is never validated here.
                If (Object.ReferenceEquals(Me.XMLTrxField, value) <> True) Then
                    Me.XMLTrxField = value
                    Me.RaisePropertyChanged("XMLTrx")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' RaiseEvent with no subscribers does nothing in VB, so setters need no null check.
        ''' Handlers run synchronously inside the setter.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' Protected so a derived type can raise notifications for its own members. The name passed
        ''' must match the property name exactly, because listeners match on the string.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            ' The sender is Me, so one handler attached to several objects can tell which one
            ' changed.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
    
    '''<summary>
    '''Clase que registra los datos asociados a una novedad con novedad
    '''</summary>
    <System.Runtime.Serialization.DataContractAttribute(Name:="ProyNovedadDetalle", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex")>  _
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>  _
    <System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class ProyNovedadDetalle
        Inherits Object
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged
        
        ''' <summary>
        ''' Same structure as ProyCompraDetalle, with the same NonSerialized extension data. The
        ''' classes are distinct types despite sharing CodCtivo, Ctivo, CtivoPrestamo, IdPrestamo
        ''' and NombrePrestamo, so one cannot be passed where the other is expected.
        ''' </summary>
        <System.NonSerializedAttribute()>  _
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CodCtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ComentarioField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private CtivoPrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private IdPrestamoField As Double
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private LIncorporadaField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private NombrePrestamoField As String
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private TipoNovedadField As Integer
        
        <System.Runtime.Serialization.OptionalFieldAttribute()>  _
        Private ValorField As Double
        
        ''' <summary>
        ''' Hidden from property grids; the serializer fills and reads it during serialization.
        ''' </summary>
        <Global.System.ComponentModel.BrowsableAttribute(false)>  _
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set
                ' Plain assignment with no change test or event.
                Me.extensionDataField = value
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CodCtivo() As String
            Get
                Return Me.CodCtivoField
            End Get
            Set
                ' Reference comparison, so equal text from a different instance still raises
                ' CodCtivo.
                If (Object.ReferenceEquals(Me.CodCtivoField, value) <> True) Then
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Comentario() As String
            Get
                Return Me.ComentarioField
            End Get
            Set
                ' Comentario is free text; Nothing and an empty string are distinct values and
                ' switching between them raises the event.
                If (Object.ReferenceEquals(Me.ComentarioField, value) <> True) Then
                    Me.ComentarioField = value
                    Me.RaisePropertyChanged("Comentario")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Ctivo() As String
            Get
                Return Me.CtivoField
            End Get
            Set
                ' Same reference-based change test as CodCtivo; setting Ctivo does not touch
                ' CodCtivo or CtivoPrestamo.
                If (Object.ReferenceEquals(Me.CtivoField, value) <> True) Then
                    Me.CtivoField = value
                    Me.RaisePropertyChanged("Ctivo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property CtivoPrestamo() As String
            Get
                Return Me.CtivoPrestamoField
            End Get
            Set
                ' Stored as given with no check against Ctivo.
                If (Object.ReferenceEquals(Me.CtivoPrestamoField, value) <> True) Then
                    Me.CtivoPrestamoField = value
                    Me.RaisePropertyChanged("CtivoPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property IdPrestamo() As Double
            Get
                Return Me.IdPrestamoField
            End Get
            Set
                ' Double value; whole numbers stay exact up to 2^53, and NaN counts as equal to
                ' NaN.
                If (Me.IdPrestamoField.Equals(value) <> True) Then
                    Me.IdPrestamoField = value
                    Me.RaisePropertyChanged("IdPrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property LIncorporada() As String
            Get
                Return Me.LIncorporadaField
            End Get
            Set
                ' LIncorporada is plain text; no format is checked.
                If (Object.ReferenceEquals(Me.LIncorporadaField, value) <> True) Then
                    Me.LIncorporadaField = value
                    Me.RaisePropertyChanged("LIncorporada")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property NombrePrestamo() As String
            Get
                Return Me.NombrePrestamoField
            End Get
            Set
                ' Reference comparison, like every string member here.
                If (Object.ReferenceEquals(Me.NombrePrestamoField, value) <> True) Then
                    Me.NombrePrestamoField = value
                    Me.RaisePropertyChanged("NombrePrestamo")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property TipoNovedad() As Integer
            Get
                Return Me.TipoNovedadField
            End Get
            Set
                ' Any Integer is accepted as TipoNovedad; there is no check against a set of
                ' allowed codes.
                If (Me.TipoNovedadField.Equals(value) <> True) Then
                    Me.TipoNovedadField = value
                    Me.RaisePropertyChanged("TipoNovedad")
                End If
            End Set
        End Property
        
        <System.Runtime.Serialization.DataMemberAttribute()>  _
        Public Property Valor() As Double
            Get
                Return Me.ValorField
            End Get
            Set
                ' Exact Double comparison, so a recomputed amount that differs only by rounding
                ' still raises Valor.
                If (Me.ValorField.Equals(value) <> True) Then
                    Me.ValorField = value
                    Me.RaisePropertyChanged("Valor")
                End If
            End Set
        End Property
        
        ''' <summary>
        ''' With no subscriber, raising this event does nothing, so objects can be used without any
        ''' binding attached.
        ''' </summary>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        
        ''' <summary>
        ''' The string must match the property name exactly, or listeners filtering by name will
        ''' miss the change.
        ''' </summary>
        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
