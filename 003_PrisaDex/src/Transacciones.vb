' Describes a transaction type as a TRX element whose eleven values are written as XML attributes
' or as data-contract members. Each value is kept in a private field behind a pass-through
' property. Nothing is validated or computed, and no property refers to another.
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Runtime.Serialization
<Serializable> _
<XmlRoot("TRX")> _
<DataContract()> _
Public Class Transacciones

    Private gsId As String
    Private gsDescripcion As String
    Private gsSigla As String
    Private gsPIN1 As String
    Private gsPIN2 As String
    Private gsPIN3 As String
    Private gsPIN4 As String
    Private gsPIN5 As String
    Private gsXSL As String
    Private giCtivo As Integer
    Private giTipo As Integer

    ''' <summary>
    ''' Int32 and Integer name the same 32-bit type, so Ctivo and Tipo behave the same way. Both
    ''' default to 0 and are always written, never left out the way an unset string is.
    ''' </summary>
    <DataMember()> _
      <XmlAttribute("Ctivo")> _
    Public Property Ctivo() As Int32
        Get
            Return giCtivo
        End Get
        Set(ByVal value As Int32)
            giCtivo = value
        End Set

    End Property

    ''' <summary>
    ''' The order of attributes on a declaration has no effect, so listing XmlAttribute before
    ''' DataMember here changes nothing in either serialized form.
    ''' </summary>
    <XmlAttribute("Tipo")> _
       <DataMember()> _
    Public Property Tipo() As Integer
        Get
            Return giTipo
        End Get
        Set(ByVal value As Integer)
            giTipo = value
        End Set
    End Property

    <DataMember()> _
    <XmlAttribute("Id")> _
    Public Property Id() As String
        Get
            Return gsId
        End Get
        Set(ByVal value As String)
            gsId = value
        End Set
    End Property

    <DataMember()> _
   <XmlAttribute("Descripcion")> _
   Public Property Descripcion() As String
        Get
            Return gsDescripcion
        End Get
        Set(ByVal value As String)
            gsDescripcion = value
        End Set
    End Property

    <DataMember()> _
  <XmlAttribute("Sigla")> _
  Public Property Sigla() As String
        Get
            Return gsSigla
        End Get
        Set(ByVal value As String)
            gsSigla = value
        End Set
    End Property

    ''' <summary>
    ''' PIN1 to PIN5 are plain strings that go in and out unchanged. A value left as Nothing
    ''' produces no attribute in the XML.
    ''' </summary>
    <DataMember()> _
   <XmlAttribute("PIN1")> _
   Public Property PIN1() As String
        Get
            Return gsPIN1
        End Get
        Set(ByVal value As String)
            gsPIN1 = value
        End Set
    End Property

    <DataMember()> _
   <XmlAttribute("PIN2")> _
   Public Property PIN2() As String
        Get
            Return gsPIN2
        End Get
        Set(ByVal value As String)
            gsPIN2 = value
        End Set
    End Property

    <DataMember()> _
  <XmlAttribute("PIN3")> _
  Public Property PIN3() As String
        Get
            Return gsPIN3
        End Get
        Set(ByVal value As String)
            gsPIN3 = value
        End Set
    End Property

    <DataMember()> _
 <XmlAttribute("PIN4")> _
 Public Property PIN4() As String
        Get
            Return gsPIN4
        End Get
        Set(ByVal value As String)
            gsPIN4 = value
        End Set
    End Property

    <DataMember()> _
 <XmlAttribute("PIN5")> _
 Public Property PIN5() As String
        Get
            Return gsPIN5
        End Get
        Set(ByVal value As String)
            gsPIN5 = value
        End Set
    End Property
    ''' <summary>
    ''' XSL holds its content only as a string; nothing in this class loads or applies a
    ''' transformation.
    ''' </summary>
    <DataMember()> _
 <XmlAttribute("XSL")> _
 Public Property XSL() As String
        Get
            Return gsXSL
        End Get
        Set(ByVal value As String)
            gsXSL = value
        End Set
    End Property

End Class
