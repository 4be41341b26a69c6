' Defines three data contracts derived from Persona (Fondeador, PNatural and PJuridica) that carry
' record data across a service boundary. Each contract has a fixed contract name and a shared
' contract namespace. Each class pairs private backing fields, marked optional for formatter-based
' serialization, with public properties that the data contract serializer reads and writes. Every
' setter stores a new value only when it differs from the current one, then calls the inherited
' RaisePropertyChanged with that property's own name, so assigning an equal value again makes no
' call. No member validates, converts or cross-checks values: the types only hold and move them.
Namespace SRVLorrinix7

    <Global.System.SerializableAttribute(),
     Global.System.Diagnostics.DebuggerStepThroughAttribute(),
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="Fondeador", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0")>
    Partial Public Class Fondeador
        Inherits Persona

        ''' <summary>
        ''' Fondeador adds these members to the ones it inherits from Persona, and the data contract
        ''' serializer writes the base members before these. The contract name is given explicitly
        ''' in the DataContract attribute, so renaming the class leaves the wire name unchanged.
        ''' OptionalField lets a formatter that serializes fields (the type is also marked
        ''' Serializable) accept a stream where this field is missing. The field then keeps its
        ''' default value, 0 in this case.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private AnualidadField As Integer

        ''' <summary>
        ''' When this flag is missing from an incoming stream it reads as False, so a reader can't
        ''' tell "not sent" from "sent as False". The same holds for every Boolean field in this
        ''' class.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private AplicaIvaField As Boolean

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private AplicaReCompraParcialField As Boolean

        ''' <summary>
        ''' String fields start as Nothing and stay Nothing when missing from the stream. For the
        ''' setter comparisons below, Nothing and an empty string are different values.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CargoField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CodCtivoField As Decimal

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CondicionesOperacionField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CuentaFRField As Long

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CuentaFR2Field As Long

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private DAnualidadField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private DiasExactosField As Boolean

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FDCuentaRecaudoField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FDMetodologiaPagoField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FDPlantillasField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FDPlantillasDescField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FDPlantillasN1Field As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FReservaField As Decimal

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FReserva2Field As Decimal

        ''' <summary>
        ''' Date is a value type, so an unset or missing date holds DateTime.MinValue rather than
        ''' Nothing. Code that needs to detect "no date" must test for that value.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FechaLimiteVTAField As Date

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private HabilesField As Boolean

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private ISegurosField As Boolean

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private IncrementaDTFField As Boolean

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private MetodologiaField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private NombreContactoField As String

        ''' <summary>
        ''' Double is binary floating point, unlike the Decimal fields, so a value such as 0.1 is
        ''' stored only approximately. Sums and comparisons on it can differ in the last digits.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PRetenidaField As Double

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PlantillaEField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PlantillaTField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private ProcesoFRField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private ProcesoFRDescField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private TasaField As Decimal

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private ValorFondeadorField As Double

        ''' <summary>
        ''' The XML-named fields are kept as plain text and nothing here parses them. The data
        ''' contract serializer writes them as escaped string content, not as nested elements.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private XMLATRIBUTOSField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private XMLValidacionesField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private XMilContableField As Boolean

        ''' <summary>
        ''' The lowercase initial is part of the member name, so it is also part of the element name
        ''' on the wire.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private tipoCtivoField As String

        ''' <summary>
        ''' A DataMember with no Name, Order or IsRequired takes its element name from the property,
        ''' is ordered alphabetically among this class's members, and may be missing on read.
        ''' Value-type setters here compare with Equals. For Integer that is plain numeric equality:
        ''' if the field already holds 5, setting 5 again leaves it untouched and raises nothing.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Anualidad() As Integer
            Get
                Return Me.AnualidadField
            End Get
            Set(value As Integer)
                ' The serializer fills the object through this setter, so any incoming value that
                ' differs from the default also makes the notification call during a read. Without
                ' this guard, every assignment would raise, including equal ones.
                If (Me.AnualidadField.Equals(value) <> True) Then
                    Me.AnualidadField = value
                    ' The string passed here must match the property name exactly. The compiler
                    ' doesn't check it, so a mismatch would report a change under a name no
                    ' binding recognizes.
                    Me.RaisePropertyChanged("Anualidad")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property AplicaIva() As Boolean
            Get
                Return Me.AplicaIvaField
            End Get
            Set(value As Boolean)
                If (Me.AplicaIvaField.Equals(value) <> True) Then
                    Me.AplicaIvaField = value
                    Me.RaisePropertyChanged("AplicaIva")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property AplicaReCompraParcial() As Boolean
            Get
                Return Me.AplicaReCompraParcialField
            End Get
            Set(value As Boolean)
                If (Me.AplicaReCompraParcialField.Equals(value) <> True) Then
                    Me.AplicaReCompraParcialField = value
                    Me.RaisePropertyChanged("AplicaReCompraParcial")
                End If
            End Set
        End Property

        ''' <summary>
        ''' String setters compare references, not text. A new String instance with the same text is
        ''' still stored and still raises. Assigning Nothing over Nothing raises nothing, and going
        ''' from Nothing to an empty string counts as a change.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Cargo() As String
            Get
                Return Me.CargoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.CargoField, value) <> True) Then
                    Me.CargoField = value
                    Me.RaisePropertyChanged("Cargo")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Decimal.Equals compares numeric value and ignores scale. With the field at 12.0,
        ''' assigning 12.00 is treated as equal, so the field keeps 12.0 with its single decimal
        ''' place and no call is made.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CodCtivo() As Decimal
            Get
                Return Me.CodCtivoField
            End Get
            Set(value As Decimal)
                If (Me.CodCtivoField.Equals(value) <> True) Then
                    Me.CodCtivoField = value
                    Me.RaisePropertyChanged("CodCtivo")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CondicionesOperacion() As String
            Get
                Return Me.CondicionesOperacionField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.CondicionesOperacionField, value) <> True) Then
                    Me.CondicionesOperacionField = value
                    Me.RaisePropertyChanged("CondicionesOperacion")
                End If
            End Set
        End Property

        ''' <summary>
        ''' CuentaFR and CuentaFR2 are independent 64-bit values. Nothing here keeps them consistent
        ''' with each other, and changing one raises only its own name.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CuentaFR() As Long
            Get
                Return Me.CuentaFRField
            End Get
            Set(value As Long)
                If (Me.CuentaFRField.Equals(value) <> True) Then
                    Me.CuentaFRField = value
                    Me.RaisePropertyChanged("CuentaFR")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CuentaFR2() As Long
            Get
                Return Me.CuentaFR2Field
            End Get
            Set(value As Long)
                If (Me.CuentaFR2Field.Equals(value) <> True) Then
                    Me.CuentaFR2Field = value
                    Me.RaisePropertyChanged("CuentaFR2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored separately from the Integer Anualidad, so setting one never updates the other and
        ''' the two can disagree.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DAnualidad() As String
            Get
                Return Me.DAnualidadField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DAnualidadField, value) <> True) Then
                    Me.DAnualidadField = value
                    Me.RaisePropertyChanged("DAnualidad")
                End If
            End Set
        End Property

        ''' <summary>
        ''' DiasExactos and Habiles are independent flags with no rule between them, so both can be
        ''' True at the same time.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DiasExactos() As Boolean
            Get
                Return Me.DiasExactosField
            End Get
            Set(value As Boolean)
                If (Me.DiasExactosField.Equals(value) <> True) Then
                    Me.DiasExactosField = value
                    Me.RaisePropertyChanged("DiasExactos")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FDCuentaRecaudo() As String
            Get
                Return Me.FDCuentaRecaudoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.FDCuentaRecaudoField, value) <> True) Then
                    Me.FDCuentaRecaudoField = value
                    Me.RaisePropertyChanged("FDCuentaRecaudo")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FDMetodologiaPago() As String
            Get
                Return Me.FDMetodologiaPagoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.FDMetodologiaPagoField, value) <> True) Then
                    Me.FDMetodologiaPagoField = value
                    Me.RaisePropertyChanged("FDMetodologiaPago")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FDPlantillas, FDPlantillasDesc and FDPlantillasN1 are set independently. A change to one
        ''' raises only that one's name and leaves the others as they were.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FDPlantillas() As String
            Get
                Return Me.FDPlantillasField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.FDPlantillasField, value) <> True) Then
                    Me.FDPlantillasField = value
                    Me.RaisePropertyChanged("FDPlantillas")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FDPlantillasDesc() As String
            Get
                Return Me.FDPlantillasDescField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.FDPlantillasDescField, value) <> True) Then
                    Me.FDPlantillasDescField = value
                    Me.RaisePropertyChanged("FDPlantillasDesc")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FDPlantillasN1() As String
            Get
                Return Me.FDPlantillasN1Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.FDPlantillasN1Field, value) <> True) Then
                    Me.FDPlantillasN1Field = value
                    Me.RaisePropertyChanged("FDPlantillasN1")
                End If
            End Set
        End Property

        ''' <summary>
        ''' FReserva and FReserva2 are separate Decimal values and use the same scale-blind
        ''' comparison as CodCtivo. With FReserva at 3.0, assigning 3.000 keeps 3.0 and raises
        ''' nothing.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FReserva() As Decimal
            Get
                Return Me.FReservaField
            End Get
            Set(value As Decimal)
                If (Me.FReservaField.Equals(value) <> True) Then
                    Me.FReservaField = value
                    Me.RaisePropertyChanged("FReserva")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FReserva2() As Decimal
            Get
                Return Me.FReserva2Field
            End Get
            Set(value As Decimal)
                If (Me.FReserva2Field.Equals(value) <> True) Then
                    Me.FReserva2Field = value
                    Me.RaisePropertyChanged("FReserva2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Date.Equals compares only the tick count and ignores Kind. Assigning a value with the
        ''' same ticks but a different Kind, such as Utc over Local, is treated as unchanged, and
        ''' the stored Kind stays as it was.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FechaLimiteVTA() As Date
            Get
                Return Me.FechaLimiteVTAField
            End Get
            Set(value As Date)
                If (Me.FechaLimiteVTAField.Equals(value) <> True) Then
                    Me.FechaLimiteVTAField = value
                    Me.RaisePropertyChanged("FechaLimiteVTA")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The change check is the same Boolean equality as DiasExactos: only a real switch between
        ''' True and False stores the value and raises.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Habiles() As Boolean
            Get
                Return Me.HabilesField
            End Get
            Set(value As Boolean)
                If (Me.HabilesField.Equals(value) <> True) Then
                    Me.HabilesField = value
                    Me.RaisePropertyChanged("Habiles")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ISeguros() As Boolean
            Get
                Return Me.ISegurosField
            End Get
            Set(value As Boolean)
                If (Me.ISegurosField.Equals(value) <> True) Then
                    Me.ISegurosField = value
                    Me.RaisePropertyChanged("ISeguros")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property IncrementaDTF() As Boolean
            Get
                Return Me.IncrementaDTFField
            End Get
            Set(value As Boolean)
                If (Me.IncrementaDTFField.Equals(value) <> True) Then
                    Me.IncrementaDTFField = value
                    Me.RaisePropertyChanged("IncrementaDTF")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Metodologia is stored apart from FDMetodologiaPago, and neither setter touches the
        ''' other.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Metodologia() As String
            Get
                Return Me.MetodologiaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.MetodologiaField, value) <> True) Then
                    Me.MetodologiaField = value
                    Me.RaisePropertyChanged("Metodologia")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NombreContacto() As String
            Get
                Return Me.NombreContactoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.NombreContactoField, value) <> True) Then
                    Me.NombreContactoField = value
                    Me.RaisePropertyChanged("NombreContacto")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Double.Equals treats NaN as equal to NaN, unlike the = operator, so assigning NaN a
        ''' second time raises nothing. It also treats 0.0 and -0.0 as equal, so flipping the sign
        ''' of zero is ignored and the old sign stays.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PRetenida() As Double
            Get
                Return Me.PRetenidaField
            End Get
            Set(value As Double)
                If (Me.PRetenidaField.Equals(value) <> True) Then
                    Me.PRetenidaField = value
                    Me.RaisePropertyChanged("PRetenida")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PlantillaE() As String
            Get
                Return Me.PlantillaEField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PlantillaEField, value) <> True) Then
                    Me.PlantillaEField = value
                    Me.RaisePropertyChanged("PlantillaE")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PlantillaT() As String
            Get
                Return Me.PlantillaTField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PlantillaTField, value) <> True) Then
                    Me.PlantillaTField = value
                    Me.RaisePropertyChanged("PlantillaT")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ProcesoFR() As String
            Get
                Return Me.ProcesoFRField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ProcesoFRField, value) <> True) Then
                    Me.ProcesoFRField = value
                    Me.RaisePropertyChanged("ProcesoFR")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ProcesoFRDesc() As String
            Get
                Return Me.ProcesoFRDescField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ProcesoFRDescField, value) <> True) Then
                    Me.ProcesoFRDescField = value
                    Me.RaisePropertyChanged("ProcesoFRDesc")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This uses the same Decimal comparison as CodCtivo. With Tasa at 1.5, assigning 1.50
        ''' keeps 1.5 with one decimal place and makes no notification call.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Tasa() As Decimal
            Get
                Return Me.TasaField
            End Get
            Set(value As Decimal)
                If (Me.TasaField.Equals(value) <> True) Then
                    Me.TasaField = value
                    Me.RaisePropertyChanged("Tasa")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This uses the same Double comparison as PRetenida, so NaN over NaN and -0.0 over 0.0
        ''' both count as unchanged.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ValorFondeador() As Double
            Get
                Return Me.ValorFondeadorField
            End Get
            Set(value As Double)
                If (Me.ValorFondeadorField.Equals(value) <> True) Then
                    Me.ValorFondeadorField = value
                    Me.RaisePropertyChanged("ValorFondeador")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The whole text is compared by reference, so replacing it with a rebuilt string of
        ''' identical content still stores the new instance and raises.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property XMLATRIBUTOS() As String
            Get
                Return Me.XMLATRIBUTOSField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.XMLATRIBUTOSField, value) <> True) Then
                    Me.XMLATRIBUTOSField = value
                    Me.RaisePropertyChanged("XMLATRIBUTOS")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property XMLValidaciones() As String
            Get
                Return Me.XMLValidacionesField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.XMLValidacionesField, value) <> True) Then
                    Me.XMLValidacionesField = value
                    Me.RaisePropertyChanged("XMLValidaciones")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This uses the same Boolean change check as the other flags. When missing on read it
        ''' stays False.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property XMilContable() As Boolean
            Get
                Return Me.XMilContableField
            End Get
            Set(value As Boolean)
                If (Me.XMilContableField.Equals(value) <> True) Then
                    Me.XMilContableField = value
                    Me.RaisePropertyChanged("XMilContable")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The similar name to the Decimal CodCtivo is not enforced: the two are stored separately,
        ''' and setting one doesn't touch the other.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property tipoCtivo() As String
            Get
                Return Me.tipoCtivoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.tipoCtivoField, value) <> True) Then
                    Me.tipoCtivoField = value
                    Me.RaisePropertyChanged("tipoCtivo")
                End If
            End Set
        End Property
    End Class

    <Global.System.SerializableAttribute(),
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="PNatural", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
     Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Partial Public Class PNatural
        Inherits Persona

        ''' <summary>
        ''' PNatural adds these members to Persona's. Every field except FechaNacimiento is a
        ''' String, so all but that one stay Nothing when missing from a stream.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private Apellido1Field As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private Apellido2Field As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private DocumentoConyugeField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private EmailConygeField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private EstadoCivilField As String

        ''' <summary>
        ''' Like the Fondeador date, this holds DateTime.MinValue when unset or missing, not
        ''' Nothing.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private FechaNacimientoField As Date

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private LugarNacimientoField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private NacionalidadField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private Nombre1Field As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private Nombre2Field As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PERApellidosField As String

        ''' <summary>
        ''' This PERCodigoLector is declared here with its own backing field, separately from the
        ''' PJuridica member of the same name.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PERCodigoLectorField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PERDocCiudadField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PEREstratoField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PERNombresField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private SexoField As String

        ''' <summary>
        ''' No rule ties TipoDocumentoConyuge to DocumentoConyuge, so either one can be set, cleared
        ''' or missing without the other.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private TipoDocumentoConyugeField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private TipoViviendaField As String

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Apellido1() As String
            Get
                Return Me.Apellido1Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Apellido1Field, value) <> True) Then
                    Me.Apellido1Field = value
                    Me.RaisePropertyChanged("Apellido1")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Apellido2() As String
            Get
                Return Me.Apellido2Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Apellido2Field, value) <> True) Then
                    Me.Apellido2Field = value
                    Me.RaisePropertyChanged("Apellido2")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property DocumentoConyuge() As String
            Get
                Return Me.DocumentoConyugeField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.DocumentoConyugeField, value) <> True) Then
                    Me.DocumentoConyugeField = value
                    Me.RaisePropertyChanged("DocumentoConyuge")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The member name, spelling included, is the element name the serializer reads and writes.
        ''' Renaming the property changes the contract unless DataMember is given the current name
        ''' through its Name setting.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EmailConyge() As String
            Get
                Return Me.EmailConygeField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.EmailConygeField, value) <> True) Then
                    Me.EmailConygeField = value
                    Me.RaisePropertyChanged("EmailConyge")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property EstadoCivil() As String
            Get
                Return Me.EstadoCivilField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.EstadoCivilField, value) <> True) Then
                    Me.EstadoCivilField = value
                    Me.RaisePropertyChanged("EstadoCivil")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The change check is Date.Equals, which compares ticks only. A birth date re-assigned
        ''' with a different Kind but the same ticks raises nothing and keeps the stored Kind.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property FechaNacimiento() As Date
            Get
                Return Me.FechaNacimientoField
            End Get
            Set(value As Date)
                If (Me.FechaNacimientoField.Equals(value) <> True) Then
                    Me.FechaNacimientoField = value
                    Me.RaisePropertyChanged("FechaNacimiento")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property LugarNacimiento() As String
            Get
                Return Me.LugarNacimientoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.LugarNacimientoField, value) <> True) Then
                    Me.LugarNacimientoField = value
                    Me.RaisePropertyChanged("LugarNacimiento")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Nacionalidad() As String
            Get
                Return Me.NacionalidadField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.NacionalidadField, value) <> True) Then
                    Me.NacionalidadField = value
                    Me.RaisePropertyChanged("Nacionalidad")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Nombre1() As String
            Get
                Return Me.Nombre1Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Nombre1Field, value) <> True) Then
                    Me.Nombre1Field = value
                    Me.RaisePropertyChanged("Nombre1")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Nombre2() As String
            Get
                Return Me.Nombre2Field
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.Nombre2Field, value) <> True) Then
                    Me.Nombre2Field = value
                    Me.RaisePropertyChanged("Nombre2")
                End If
            End Set
        End Property

        ''' <summary>
        ''' PERApellidos is stored apart from Apellido1 and Apellido2, just as PERNombres is apart
        ''' from Nombre1 and Nombre2. Nothing here builds one from the others, so they can disagree.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PERApellidos() As String
            Get
                Return Me.PERApellidosField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PERApellidosField, value) <> True) Then
                    Me.PERApellidosField = value
                    Me.RaisePropertyChanged("PERApellidos")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PERCodigoLector() As String
            Get
                Return Me.PERCodigoLectorField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PERCodigoLectorField, value) <> True) Then
                    Me.PERCodigoLectorField = value
                    Me.RaisePropertyChanged("PERCodigoLector")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PERDocCiudad() As String
            Get
                Return Me.PERDocCiudadField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PERDocCiudadField, value) <> True) Then
                    Me.PERDocCiudadField = value
                    Me.RaisePropertyChanged("PERDocCiudad")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is free text. No list of allowed values is checked here, and an empty string is
        ''' stored and raised like any other new value.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PEREstrato() As String
            Get
                Return Me.PEREstratoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PEREstratoField, value) <> True) Then
                    Me.PEREstratoField = value
                    Me.RaisePropertyChanged("PEREstrato")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PERNombres() As String
            Get
                Return Me.PERNombresField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PERNombresField, value) <> True) Then
                    Me.PERNombresField = value
                    Me.RaisePropertyChanged("PERNombres")
                End If
            End Set
        End Property

        ''' <summary>
        ''' No set of allowed values is enforced. Any string, Nothing included, passes through the
        ''' reference check and is stored if it is a different instance.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property Sexo() As String
            Get
                Return Me.SexoField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.SexoField, value) <> True) Then
                    Me.SexoField = value
                    Me.RaisePropertyChanged("Sexo")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property TipoDocumentoConyuge() As String
            Get
                Return Me.TipoDocumentoConyugeField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TipoDocumentoConyugeField, value) <> True) Then
                    Me.TipoDocumentoConyugeField = value
                    Me.RaisePropertyChanged("TipoDocumentoConyuge")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property TipoVivienda() As String
            Get
                Return Me.TipoViviendaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TipoViviendaField, value) <> True) Then
                    Me.TipoViviendaField = value
                    Me.RaisePropertyChanged("TipoVivienda")
                End If
            End Set
        End Property
    End Class

    <Global.System.SerializableAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Runtime.Serialization", "4.0.0.0"),
     Global.System.Runtime.Serialization.DataContractAttribute(Name:="PJuridica", [Namespace]:="http://schemas.datacontract.org/2004/07/PrisaDex"),
     Global.System.Diagnostics.DebuggerStepThroughAttribute()>
    Partial Public Class PJuridica
        Inherits Persona

        ''' <summary>
        ''' PJuridica adds seven string members to Persona's. All of them are Nothing until they are
        ''' set or read from a stream.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private ActividaEconomicaField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private CodigoEscalafonField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private InfomacionTributariaField As String

        ''' <summary>
        ''' NumeroDocRepresentanteLegal and TipoDocRepresentanteLegal are stored independently, and
        ''' neither setter checks or updates the other.
        ''' </summary>
        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private NumeroDocRepresentanteLegalField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private PERCodigoLectorField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private TipoDocRepresentanteLegalField As String

        <Global.System.Runtime.Serialization.OptionalFieldAttribute()>
        Private TipoEntidadField As String

        ''' <summary>
        ''' As with the PNatural members, the element name on the wire is exactly the property name
        ''' as written. Changing its spelling breaks reading of data that uses the current name.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property ActividaEconomica() As String
            Get
                Return Me.ActividaEconomicaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.ActividaEconomicaField, value) <> True) Then
                    Me.ActividaEconomicaField = value
                    Me.RaisePropertyChanged("ActividaEconomica")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property CodigoEscalafon() As String
            Get
                Return Me.CodigoEscalafonField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.CodigoEscalafonField, value) <> True) Then
                    Me.CodigoEscalafonField = value
                    Me.RaisePropertyChanged("CodigoEscalafon")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is held as free text that is not parsed or checked. A rebuilt string with identical
        ''' content still counts as a change under the reference comparison.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property InfomacionTributaria() As String
            Get
                Return Me.InfomacionTributariaField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.InfomacionTributariaField, value) <> True) Then
                    Me.InfomacionTributariaField = value
                    Me.RaisePropertyChanged("InfomacionTributaria")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property NumeroDocRepresentanteLegal() As String
            Get
                Return Me.NumeroDocRepresentanteLegalField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.NumeroDocRepresentanteLegalField, value) <> True) Then
                    Me.NumeroDocRepresentanteLegalField = value
                    Me.RaisePropertyChanged("NumeroDocRepresentanteLegal")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This member is separate from the PNatural property of the same name. Code that handles
        ''' both types must read it from each type on its own.
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property PERCodigoLector() As String
            Get
                Return Me.PERCodigoLectorField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.PERCodigoLectorField, value) <> True) Then
                    Me.PERCodigoLectorField = value
                    Me.RaisePropertyChanged("PERCodigoLector")
                End If
            End Set
        End Property

        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property TipoDocRepresentanteLegal() As String
            Get
                Return Me.TipoDocRepresentanteLegalField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TipoDocRepresentanteLegalField, value) <> True) Then
                    Me.TipoDocRepresentanteLegalField = value
                    Me.RaisePropertyChanged("TipoDocRepresentanteLegal")
                End If
            End Set
        End Property

        ''' <summary>
        ''' This is free text with no allowed-value check. Going from Nothing to an empty string
        ''' stores the empty string and raises "TipoEntidad".
        ''' </summary>
        <Global.System.Runtime.Serialization.DataMemberAttribute()>
        Public Property TipoEntidad() As String
            Get
                Return Me.TipoEntidadField
            End Get
            Set(value As String)
                If (Object.ReferenceEquals(Me.TipoEntidadField, value) <> True) Then
                    Me.TipoEntidadField = value
                    Me.RaisePropertyChanged("TipoEntidad")
                End If
            End Set
        End Property
    End Class
End Namespace
