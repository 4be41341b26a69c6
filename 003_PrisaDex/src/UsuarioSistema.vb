' Carries a fixed set of text, whole-number and flag values as one object that serializes two
' ways. XmlSerializer writes every property as an attribute of an UsuarioSistema element, named by
' its XmlAttribute, and the DataContract serializer writes the same properties under their
' property names. Each setter stores its value unchanged and each getter returns it, with no
' checks or conversions, so callers own every format and range. Only Cargo and the three Int32
' values start initialized; the other strings start as Nothing.
Imports System.Xml
Imports System.Xml.Serialization
<Serializable()> _
<XmlRoot("UsuarioSistema")> _
<System.Runtime.Serialization.DataContract()> _
Public Class UsuarioSistema
    
    ''' <summary>
    ''' XmlSerializer calls this public parameterless constructor, so field initializers run on that
    ''' path. The DataContract serializer builds the object without running constructors or
    ''' initializers.
    ''' </summary>
    Public Sub New()

    End Sub
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Cargo")> Public Property Cargo As String
        Get
            Return sCargo
        End Get
        Set(value As String)
            sCargo = value
        End Set
    End Property
    ''' <summary>
    ''' Cargo starts as an empty string rather than Nothing, so XmlSerializer writes Cargo="" for a
    ''' fresh object, while string attributes left as Nothing are omitted. After DataContract
    ''' reading, a missing Cargo stays Nothing because the initializer is skipped.
    ''' </summary>
    Private sCargo As String = ""
    ''' <summary>
    ''' The 0 initializers on Estado, METODOCARGA and CambiosEstadosProceso equal the Int32 default.
    ''' As value types, these three are always written by XmlSerializer and appear as 0 when never
    ''' set.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Estado")> Public Property Estado As Int32
        Get
            Return iEstado
        End Get
        Set(value As Int32)
            iEstado = value
        End Set
    End Property
    Private iEstado As Int32 = 0
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("METODOCARGA")> Public Property METODOCARGA As Int32
        Get
            Return giMetodoCargue
        End Get
        Set(value As Int32)
            giMetodoCargue = value
        End Set
    End Property
    ''' <summary>
    ''' METODOCARGA stores into giMetodoCargue. Only the property and attribute names reach
    ''' serialized output, so the field can be renamed freely.
    ''' </summary>
    Private giMetodoCargue As Int32 = 0
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("CambiosEstadosProceso")> Public Property CambiosEstadosProceso As Int32
        Get
            Return giCambiosEstadosProceso
        End Get
        Set(value As Int32)
            giCambiosEstadosProceso = value
        End Set
    End Property
    Private giCambiosEstadosProceso As Int32 = 0
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NOMBRES")> Public Property NOMBRES As String
        Get
            Return sNombres
        End Get
        Set(value As String)
            sNombres = value
        End Set
    End Property
    Private sNombres As String
    ''' <summary>
    ''' XMLPROCESOS is kept as a plain string in an attribute. XmlSerializer escapes any markup
    ''' characters in it, and reading gives back the same text rather than nested XML nodes.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("XMLPROCESOS")> Public Property XMLPROCESOS As String
        Get
            Return sXmlProcesos
        End Get
        Set(value As String)
            sXmlProcesos = value
        End Set
    End Property
    Private sXmlProcesos As String

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NOMBREEMPRESAA")> Public Property NOMBREEMPRESAA As String
        Get
            Return sNombreEmpresaA
        End Get
        Set(value As String)
            sNombreEmpresaA = value
        End Set
    End Property
    Private sNombreEmpresaA As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("EMPRESAA")> Public Property EMPRESAA As String
        Get
            Return sEmpresaA
        End Get
        Set(value As String)
            sEmpresaA = value
        End Set
    End Property
    Private sEmpresaA As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NOMBREOFICINA")> Public Property NOMBREOFICINA As String
        Get
            Return sNombreOficina
        End Get
        Set(value As String)
            sNombreOficina = value
        End Set
    End Property
    Private sNombreOficina As String
    ''' <summary>
    ''' OFICINA is the one Long here. XmlSerializer writes it as integer text, and reading fails on
    ''' an attribute value that is not a whole number within Int64 range.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("OFICINA")> Public Property OFICINA As Long
        Get
            Return lOficina
        End Get
        Set(value As Long)
            lOficina = value
        End Set
    End Property
    Private lOficina As Long
    ''' <summary>
    ''' MISMOUSUARIO starts False, and XmlSerializer writes it as xs:boolean text, true or false.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("MISMOUSUARIO")> Public Property MISMOUSUARIO As Boolean
        Get
            Return bMismoUsuario
        End Get
        Set(value As Boolean)
            bMismoUsuario = value
        End Set
    End Property
    Private bMismoUsuario As Boolean
    ''' <summary>
    ''' NIVEL3, NIVEL2 and NIVEL1 are independent strings. Their declaration order does not matter
    ''' to the DataContract serializer, which orders members without an explicit Order
    ''' alphabetically.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NIVEL3")> Public Property NIVEL3 As String
        Get
            Return sNivel3
        End Get
        Set(value As String)
            sNivel3 = value
        End Set
    End Property
    Private sNivel3 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NIVEL2")> Public Property NIVEL2 As String
        Get
            Return sNivel2
        End Get
        Set(value As String)
            sNivel2 = value
        End Set
    End Property
    Private sNivel2 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NIVEL1")> Public Property NIVEL1 As String
        Get
            Return sNivel1
        End Get
        Set(value As String)
            sNivel1 = value
        End Set
    End Property
    Private sNivel1 As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NOMBREPERFIL")> Public Property NOMBREPERFIL As String
        Get
            Return sNombrePerfil
        End Get
        Set(value As String)
            sNombrePerfil = value
        End Set
    End Property
    Private sNombrePerfil As String
    ''' <summary>
    ''' PERMENU through PERDOCUMENTOS are six strings passed through untouched; nothing in this
    ''' class parses or validates their content.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERMENU")> Public Property PERMENU As String
        Get
            Return sPERMenu
        End Get
        Set(value As String)
            sPERMenu = value
        End Set
    End Property
    Private sPERMenu As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PEREXPORTAR")> Public Property PEREXPORTAR As String
        Get
            Return sPERExportar
        End Get
        Set(value As String)
            sPERExportar = value
        End Set
    End Property
    Private sPERExportar As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERIMPORTAR")> Public Property PERIMPORTAR As String
        Get
            Return sPERImportar
        End Get
        Set(value As String)
            sPERImportar = value
        End Set
    End Property
    Private sPERImportar As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERPROCESOS")> Public Property PERPROCESOS As String
        Get
            Return sPERProcesos
        End Get
        Set(value As String)
            sPERProcesos = value
        End Set
    End Property
    Private sPERProcesos As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERPROCESOSEXP")> Public Property PERPROCESOSEXP As String
        Get
            Return sPERProcesosExp
        End Get
        Set(value As String)
            sPERProcesosExp = value
        End Set
    End Property
    Private sPERProcesosExp As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("PERDOCUMENTOS")> Public Property PERDOCUMENTOS As String
        Get
            Return sPERDocumentos
        End Get
        Set(value As String)
            sPERDocumentos = value
        End Set
    End Property
    Private sPERDocumentos As String
    ''' <summary>
    ''' NDOC and TDOC are strings, so a value such as 007 keeps its leading zeros through both
    ''' serializers.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("NDOC")> Public Property NDOC As String
        Get
            Return sNdoc
        End Get
        Set(value As String)
            sNdoc = value
        End Set
    End Property
    Private sNdoc As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("TDOC")> Public Property TDOC As String
        Get
            Return sTdoc
        End Get
        Set(value As String)
            sTdoc = value
        End Set
    End Property
    Private sTdoc As String
    ''' <summary>
    ''' Only IDKATIOS appears on the wire. The field sIdLorrinix is its storage.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("IDKATIOS")> Public Property IDKATIOS As String
        Get
            Return sIdLorrinix
        End Get
        Set(value As String)
            sIdLorrinix = value
        End Set
    End Property
    Private sIdLorrinix As String
End Class
