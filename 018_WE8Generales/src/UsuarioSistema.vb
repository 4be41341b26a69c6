''' <summary>
''' Carries one user's identity, profile, office, company, processes and a set of permission strings
''' as a flat record for XmlSerializer and DataContractSerializer. Every public property is a plain
''' getter and setter over a private field, with no validation or derived value. Under XmlSerializer
''' every property except ErrorD becomes an attribute of a USU element, and ErrorD becomes a nested
''' element. UsuariosSistemasC gathers these USU elements into its list. Field initializers give a
''' new instance empty strings, zeros and a fresh ClassError, but DataContractSerializer does not
''' run them, so members missing from a contract payload stay Nothing or zero.
''' </summary>
<Serializable()> _
<Global.System.Runtime.Serialization.DataContractAttribute(), _
Global.System.Xml.Serialization.XmlRootAttribute("USU")> _
Public Class UsuarioSistema
  ''' <summary>
  ''' Empty strings by default, so XmlSerializer writes these as empty attributes instead of leaving
  ''' them out. ROLES and TIPOPERFIL differ because they start as Nothing.
  ''' </summary>
  Private sIdKatios As String = ""
  Private sTdoc As String = ""
  Private sNdoc As String = ""
  Private sNombrePerfil As String = ""
  Private sNivel1 As String = ""
  Private sNivel2 As String = ""
  Private sNivel3 As String = ""
  Private bMismoUsuario As Boolean
  ''' <summary>
  ''' Office key held as a Long, so the OFICINA attribute must be a whole number within the Int64
  ''' range or reading fails.
  ''' </summary>
  Private lOficina As Long
  Private sNombreOficina As String = ""
  Private sEmpresaA As String = ""
  Private sNombreEmpresaA As String = ""
  ''' <summary>
  ''' XML text kept as a plain string. When written as an attribute its markup is escaped and then
  ''' restored on reading, so it never appears as nested elements.
  ''' </summary>
  Private sXmlProcesos As String = ""
  Private sNombres As String = ""
  ''' <summary>
  ''' The PER fields are stored and returned unchanged; nothing in this class parses or checks their
  ''' format.
  ''' </summary>
  Private sPERMenu As String = ""
  Private sPERExportar As String = ""
  Private sPERImportar As String = ""
  Private sPERProcesos As String = ""
  Private sPERProcesosExp As String = ""
  Private sPERDocumentos As String = ""
  Private sPERProductos As String = ""
  Private sPERFinancieros As String = ""
  Private sPERCapturas As String = ""
  Private sPERFiltros As String = ""
  Private sPERActividades As String = ""
  Private sCargo As String = ""
  Private iEstado As Integer = 0
  ''' <summary>
  ''' Exposed as METODOCARGA, a name that does not match this field's name.
  ''' </summary>
  Private giMetodoCargue As Integer = 0
  Private giCambiosEstadosProceso As Integer = 0
  ''' <summary>
  ''' Backs PERCAUSALES, while gxPerfilCausales backs PERFILCAUSALES.
  ''' </summary>
  Private gxCausales As String = ""
  Private gxPerfilCausales As String = ""
  Private gsPaginaHome As String = ""
  ''' <summary>
  ''' Created up front so ErrorD is not Nothing on a new instance. When XmlSerializer reads a USU
  ''' element with no ErrorD element, this fresh object remains.
  ''' </summary>
  Private goError As New ClassError
  ''' <summary>
  ''' Backed by gsRoles, which is declared further down with no initializer, so ROLES is Nothing and
  ''' absent from the XML until it is set.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("ROLES")> _
  Public Property ROLES() As String
    Get
      Return gsRoles
    End Get
    Set(ByVal value As String)
      gsRoles = value
    End Set
  End Property
  ''' <summary>
  ''' Like ROLES, this starts as Nothing because gsTipoPerfil has no initializer.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("TIPOPERFIL")> _
  Public Property TIPOPERFIL() As String
    Get
      Return gsTipoPerfil
    End Get
    Set(ByVal value As String)
      gsTipoPerfil = value
    End Set
  End Property
  Private gsTipoPerfil As String
  Private gsRoles As String
  ''' <summary>
  ''' ClassError is a complex type, so this is written as a nested ErrorD element rather than as an
  ''' attribute.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlElementAttribute("ErrorD")> _
Public Property ErrorD As ClassError
    Get
      Return Me.goError
    End Get
    Set(ByVal value As ClassError)
      Me.goError = value
    End Set
  End Property
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PAGINAHOME")> _
  Public Property PAGINAHOME() As String
    Get
      Return gsPaginaHome
    End Get
    Set(ByVal value As String)

      gsPaginaHome = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("PERACTIVIDADES")> _
  Public Property PERACTIVIDADES() As String
    Get
      Return sPERActividades
    End Get
    Set(ByVal value As String)

      sPERActividades = value
    End Set
  End Property
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PERCAUSALES")> _
Public Property PERCAUSALES() As String
    Get
      Return gxCausales
    End Get
    Set(ByVal value As String)
      gxCausales = value
    End Set
  End Property
<Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PERFILCAUSALES")> _
Public Property PERFILCAUSALES() As String
    Get
      Return gxPerfilCausales
    End Get
    Set(ByVal value As String)
      gxPerfilCausales = value
    End Set
  End Property
  ''' <summary>
  ''' The attribute name is mixed case, unlike its upper-case neighbours. XML names are
  ''' case-sensitive, so readers must match it exactly.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
        Global.System.Xml.Serialization.XmlAttributeAttribute("CambiosEstadosProceso")> _
Public Property CambiosEstadosProceso() As Integer
    Get
      Return giCambiosEstadosProceso
    End Get
    Set(ByVal value As Integer)
      giCambiosEstadosProceso = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
    Global.System.Xml.Serialization.XmlAttributeAttribute("METODOCARGA")> _
  Public Property METODOCARGA() As Integer
    Get
      Return giMetodoCargue
    End Get
    Set(ByVal value As Integer)
      giMetodoCargue = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("Cargo")> _
  Public Property Cargo() As String
    Get
      Return sCargo
    End Get
    Set(ByVal value As String)
      sCargo = value
    End Set
  End Property

  ''' <summary>
  ''' Integer status starting at 0; the class gives no meaning to particular values.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("Estado")> _
  Public Property Estado() As Integer
    Get
      Return iEstado
    End Get
    Set(ByVal value As Integer)
      iEstado = value
    End Set
  End Property

  ''' <summary>
  ''' Keeps a public parameterless constructor, which XmlSerializer requires in order to build
  ''' instances while reading.
  ''' </summary>
  Public Sub New()

  End Sub

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("NOMBRES")> _
  Public Property NOMBRES() As String
    Get
      Return Me.sNombres
    End Get
    Set(ByVal value As String)
      Me.sNombres = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("XMLPROCESOS")> _
  Public Property XMLPROCESOS() As String
    Get
      Return Me.sXmlProcesos
    End Get
    Set(ByVal value As String)
      Me.sXmlProcesos = value
    End Set
  End Property

  ''' <summary>
  ''' NOMBREEMPRESAA and EMPRESAA, like NOMBREOFICINA and OFICINA, are separate values, and setting
  ''' one never updates its pair.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("NOMBREEMPRESAA")> _
  Public Property NOMBREEMPRESAA() As String
    Get
      Return Me.sNombreEmpresaA
    End Get
    Set(ByVal value As String)
      Me.sNombreEmpresaA = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("EMPRESAA")> _
  Public Property EMPRESAA() As String
    Get
      Return Me.sEmpresaA
    End Get
    Set(ByVal value As String)
      Me.sEmpresaA = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("NOMBREOFICINA")> _
  Public Property NOMBREOFICINA() As String
    Get
      Return Me.sNombreOficina
    End Get
    Set(ByVal value As String)
      Me.sNombreOficina = value
    End Set
  End Property


  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("OFICINA")> _
  Public Property OFICINA() As Long
    Get
      Return Me.lOficina
    End Get
    Set(ByVal value As Long)
      Me.lOficina = value
    End Set
  End Property

  ''' <summary>
  ''' XmlSerializer writes this as true or false and on reading accepts only true, false, 1 or 0, so
  ''' text such as True makes deserialization fail.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("MISMOUSUARIO")> _
  Public Property MISMOUSUARIO() As Boolean
    Get
      Return Me.bMismoUsuario
    End Get
    Set(ByVal value As Boolean)
      Me.bMismoUsuario = value
    End Set
  End Property

  ''' <summary>
  ''' NIVEL1 to NIVEL3 are independent strings, and nothing here requires them to be filled in
  ''' order.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("NIVEL3")> _
  Public Property NIVEL3() As String
    Get
      Return Me.sNivel3
    End Get
    Set(ByVal value As String)
      Me.sNivel3 = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("NIVEL2")> _
  Public Property NIVEL2() As String
    Get
      Return Me.sNivel2
    End Get
    Set(ByVal value As String)
      Me.sNivel2 = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("NIVEL1")> _
  Public Property NIVEL1() As String
    Get
      Return Me.sNivel1
    End Get
    Set(ByVal value As String)
      Me.sNivel1 = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("NOMBREPERFIL")> _
  Public Property NOMBREPERFIL() As String
    Get
      Return Me.sNombrePerfil
    End Get
    Set(ByVal value As String)
      Me.sNombrePerfil = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PERMENU")> _
  Public Property PERMENU() As String
    Get
      Return Me.sPERMenu
    End Get
    Set(ByVal value As String)
      Me.sPERMenu = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PEREXPORTAR")> _
  Public Property PEREXPORTAR() As String
    Get
      Return Me.sPERExportar
    End Get
    Set(ByVal value As String)
      Me.sPERExportar = value
    End Set
  End Property
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
  Global.System.Xml.Serialization.XmlAttributeAttribute("PERIMPORTAR")> _
  Public Property PERIMPORTAR() As String
    Get
      Return Me.sPERImportar
    End Get
    Set(ByVal value As String)
      Me.sPERImportar = value
    End Set
  End Property
 
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("PERPROCESOS")> _
  Public Property PERPROCESOS() As String
    Get
      Return Me.sPERProcesos
    End Get
    Set(ByVal value As String)
      Me.sPERProcesos = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("PERFILTROS")> _
  Public Property PERFILTROS() As String
    Get
      Return Me.sPERFiltros
    End Get
    Set(ByVal value As String)
      Me.sPERFiltros = value
    End Set
  End Property
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("PERPROCESOSEXP")> _
  Public Property PERPROCESOSEXP() As String
    Get
      Return Me.sPERProcesosExp
    End Get
    Set(ByVal value As String)
      Me.sPERProcesosExp = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("PERDOCUMENTOS")> _
  Public Property PERDOCUMENTOS() As String
    Get
      Return Me.sPERDocumentos
    End Get
    Set(ByVal value As String)
      Me.sPERDocumentos = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("PERFINANCIEROS")> _
  Public Property PERFINANCIEROS() As String
    Get
      Return Me.sPERFinancieros
    End Get
    Set(ByVal value As String)
      Me.sPERFinancieros = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("PERCAPTURAS")> _
  Public Property PERCAPTURAS() As String
    Get
      Return Me.sPERCapturas
    End Get
    Set(ByVal value As String)
      Me.sPERCapturas = value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("PERPRODUCTOS")> _
  Public Property PERPRODUCTOS() As String
    Get
      Return Me.sPERProductos
    End Get
    Set(ByVal value As String)
      Me.sPERProductos = value
    End Set
  End Property

  ''' <summary>
  ''' Kept as text rather than as a number, so leading zeros, as in 007, survive a round trip.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
 Global.System.Xml.Serialization.XmlAttributeAttribute("NDOC")> _
  Public Property NDOC() As String
    Get
      Return Me.sNdoc
    End Get
    Set(ByVal Value As String)
      Me.sNdoc = Value
    End Set
  End Property

  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("TDOC")> _
  Public Property TDOC() As String
    Get
      Return Me.sTdoc
    End Get
    Set(ByVal Value As String)
      Me.sTdoc = Value
    End Set
  End Property

  ''' <summary>
  ''' DataMember without a name uses the property name, so the contract member is IDKATIOS while the
  ''' XML attribute is idKatios.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
   Global.System.Xml.Serialization.XmlAttributeAttribute("idKatios")> _
  Public Property IDKATIOS() As String
    Get
      Return Me.sIdKatios
    End Get
    Set(ByVal Value As String)
      Me.sIdKatios = Value
    End Set
  End Property
  ''' <summary>
  ''' Backed by sEmail, which is declared after this property and starts as empty text.
  ''' </summary>
  <Global.System.Runtime.Serialization.DataMemberAttribute(), _
Global.System.Xml.Serialization.XmlAttributeAttribute("EMAIL")> _
  Public Property EMAIL() As String
    Get
      Return Me.sEmail
    End Get
    Set(ByVal Value As String)
      Me.sEmail = Value
    End Set
  End Property
  Private sEmail As String = ""
End Class
