' Describes one bank account: account and bank identifiers, bank name, account type as both an
' Integer code and a description, account number, the owner's document type and number, and a
' third party's document. It also carries a principal flag, alias, reference and payment types.
' Nothing links the type code to its description, and nothing limits how many accounts are marked
' principal; each value is stored as set. The first eight properties wrap explicit fields, while
' the last six are auto-implemented properties with the same DataMember and XmlAttribute markings.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
<Serializable()>
<XmlRoot("CUENTAS")>
<DataContract()>
Public Class PCuentas
#Region "Atributos"
    Dim tDoc As String
    Dim nDoc As String
    Private gsPCIdCuenta As String
    Private gsPCIdBanco As String
    Private gsPCNombreBanco As String
    Private giPCTipoCuenta As Integer
    Private gsPCDescTipoCuenta As String
    Private gsPCNoCuenta As String
#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Independent of PCDescTipoCuenta: setting the code leaves the description unchanged, and the
    ''' reverse holds too.
    ''' </summary>
    <DataMember, XmlAttribute("PCTipoCuenta")>
    Public Property PCTipoCuenta() As Integer
        Get
            Return giPCTipoCuenta
        End Get
        Set(ByVal value As Integer)
            giPCTipoCuenta = value
        End Set
    End Property
    <DataMember, XmlAttribute("PCNoCuenta")>
    Public Property PCNoCuenta() As String
        Get
            Return gsPCNoCuenta
        End Get
        Set(ByVal value As String)
            gsPCNoCuenta = value
        End Set
    End Property
    <DataMember, XmlAttribute("PCDescTipoCuenta")>
    Public Property PCDescTipoCuenta() As String
        Get
            Return gsPCDescTipoCuenta
        End Get
        Set(ByVal value As String)
            gsPCDescTipoCuenta = value
        End Set
    End Property
    <DataMember, XmlAttribute("PCNombreBanco")>
    Public Property PCNombreBanco() As String
        Get
            Return gsPCNombreBanco
        End Get
        Set(ByVal value As String)
            gsPCNombreBanco = value
        End Set
    End Property
    <DataMember, XmlAttribute("PCIdBanco")>
    Public Property PCIdBanco() As String
        Get
            Return gsPCIdBanco
        End Get
        Set(ByVal value As String)
            gsPCIdBanco = value
        End Set
    End Property

    <DataMember, XmlAttribute("PCIdCuenta")>
    Public Property PCIdCuenta() As String
        Get
            Return gsPCIdCuenta
        End Get
        Set(ByVal Value As String)
            gsPCIdCuenta = Value
        End Set
    End Property

    <DataMember, XmlAttribute("tDoc")>
    Public Property tDocumento() As String
        Get
            Return tDoc
        End Get
        Set(ByVal value As String)
            tDoc = value
        End Set
    End Property
    <DataMember, XmlAttribute("nDoc")>
    Public Property nDococumento() As String
        Get
            Return nDoc
        End Get
        Set(ByVal value As String)
            nDoc = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' The third party's document uses its own pair of attributes, separate from tDoc and nDoc, so
    ''' one account can carry both an owner document and a third-party document.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("tDocumentoTercero")> Public Property tDocumentoTercero As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("nDococumentoTercero")> Public Property nDococumentoTercero As String
    ''' <summary>
    ''' XmlSerializer writes this as PRINCIPAL="true" or "false" and reads only xs:boolean forms. An
    ''' object that never set it carries False.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("PRINCIPAL")> Public Property PRINCIPAL As Boolean
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("AliasC")> Public Property AliasC As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("Referencia")> Public Property Referencia As String
    <System.Runtime.Serialization.DataMember()> <System.Xml.Serialization.XmlAttribute("TiposPago")> Public Property TiposPago As String
End Class
