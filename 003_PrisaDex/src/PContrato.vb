' Carries one employment contract record: the employee's document, contract number, employer
' document and name, contract type, position, entry and exit dates, two scale levels, contact
' data, status, two type codes, payroll-office fields, totals and observations. It also holds a
' list of code/value pairs of type PDinamicasContrato. Every property only stores and returns its
' field, so TotalIngresos and TotalDeducciones are not computed from the list and hold whatever
' the caller sets. Under XmlSerializer the scalar values become attributes of a "CONTRATOS"
' element, and each list entry becomes a repeated "PADCNContrato" child element.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System
<Serializable()>
<XmlRoot("CONTRATOS")>
<DataContract()>
Public Class PContrato
#Region "Atributos"

    ''' <summary>
    ''' Dim inside a class declares a Private field. tDoc is exposed through tDocumento, and nDoc
    ''' through nDococumento.
    ''' </summary>
    Dim tDoc As String
    Dim nDoc As String
    Private PCNoContrato As String
    Private pcDocEmpresa As String
    Private pcNDocEmpresa As String
    Private pcNombreEmpresa As String
    Private pcTipoContrato As String
    Private pcCargo As String
    Private pcFechaIngreso As Date
    Private pcFechaSalida As Date
    Private pcEscalafonNivel1 As String
    Private pcEscalafonNivel2 As String
    Private EmailE As String
    Private direccionE As String
    Private geEstado As String
    Private gsTTipo1 As String
    Private gsTTipo2 As String
    Private goPADCNContrato As List(Of PDinamicasContrato)
    Private gdTotalIngresos As Decimal
    Private gdTotalDeducciones As Decimal
    Private gdPagaduria As Integer
    Private gsPagaduria As String
    ''' <summary>
    ''' This is the only field with an initializer. A New instance, including one XmlSerializer
    ''' creates before reading, starts with an empty string, so Observacion is written as
    ''' Observacion="" rather than omitted. The DataContract and binary deserializers build objects
    ''' without running initializers, so after those an absent value stays Nothing.
    ''' </summary>
    Private gsObservaciones As String = String.Empty
#End Region

#Region "Propiedades"


    ''' <summary>
    ''' PagaduriaS and Pagaduria are separate fields, a String and an Integer; setting one never
    ''' changes the other.
    ''' </summary>
    <DataMember, XmlAttribute("PagaduriaS")>
    Public Property PagaduriaS() As String
        Get
            Return gsPagaduria
        End Get
        Set(value As String)
            gsPagaduria = value
        End Set
    End Property
    <DataMember, XmlAttribute("Observacion")>
    Public Property Observacion() As String
        Get
            Return gsObservaciones
        End Get
        Set(value As String)
            gsObservaciones = value
        End Set
    End Property
    <DataMember, XmlAttribute("Pagaduria")>
    Public Property Pagaduria() As Integer
        Get
            Return gdPagaduria
        End Get
        Set(value As Integer)
            gdPagaduria = value
        End Set
    End Property
    <DataMember, XmlAttribute("Tipo2")>
    Public Property Tipo2() As String
        Get
            Return gsTTipo2
        End Get
        Set(value As String)
            gsTTipo2 = value
        End Set
    End Property
    <DataMember, XmlAttribute("Tipo1")>
    Public Property Tipo1() As String
        Get
            Return gsTTipo1
        End Get
        Set(value As String)
            gsTTipo1 = value
        End Set
    End Property


    <DataMember, XmlAttribute("Estado")>
    Public Property Estado() As String
        Get
            Return geEstado
        End Get
        Set(value As String)
            geEstado = value
        End Set
    End Property

    <DataMember, XmlAttribute("TotalDeducciones")>
    Public Property TotalDeducciones() As Decimal
        Get
            Return gdTotalDeducciones
        End Get
        Set(value As Decimal)
            gdTotalDeducciones = value
        End Set
    End Property

    <DataMember, XmlAttribute("TotalIngresos")>
    Public Property TotalIngresos() As Decimal
        Get
            Return gdTotalIngresos
        End Get
        Set(value As Decimal)
            gdTotalIngresos = value
        End Set
    End Property

    ''' <summary>
    ''' XmlElement on a List writes its items as sibling "PADCNContrato" elements directly under
    ''' CONTRATOS, with no wrapping element. A Nothing list writes no item elements.
    ''' </summary>
    <DataMember, XmlElement("PADCNContrato")>
    Public Property PADCNContrato() As List(Of PDinamicasContrato)
        Get
            Return goPADCNContrato
        End Get
        Set(value As List(Of PDinamicasContrato))
            goPADCNContrato = value
        End Set
    End Property

    ''' <summary>
    ''' The attribute names tDoc and nDoc match those used in PCuentas.
    ''' </summary>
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
    ''' <summary>
    ''' The contract number is exposed as IdKey but serialized as the XML attribute "PCNoContrato".
    ''' The DataContract member keeps the name IdKey.
    ''' </summary>
    <DataMember, XmlAttribute("PCNoContrato")>
    Public Property IdKey() As String
        Get
            Return PCNoContrato
        End Get
        Set(ByVal Value As String)
            PCNoContrato = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcDocEmpresa")>
    Public Property DocEmpresa() As String
        Get
            Return pcDocEmpresa
        End Get
        Set(ByVal Value As String)
            pcDocEmpresa = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcNDocEmpresa")>
    Public Property NDocEmpresa() As String
        Get
            Return pcNDocEmpresa
        End Get
        Set(ByVal Value As String)
            pcNDocEmpresa = Value
        End Set
    End Property
    <DataMember, XmlAttribute("Empresa")>
    Public Property Empresa() As String
        Get
            Return pcNombreEmpresa
        End Get
        Set(ByVal Value As String)
            pcNombreEmpresa = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcTipoContrato")>
    Public Property TipoContrato() As String
        Get
            Return pcTipoContrato
        End Get
        Set(ByVal Value As String)
            pcTipoContrato = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcCargo")>
    Public Property Cargo() As String
        Get
            Return pcCargo
        End Get
        Set(ByVal Value As String)
            pcCargo = Value
        End Set
    End Property
    ''' <summary>
    ''' Attribute names differ in case: "PCFechaSalida" here and "pcFechaIngreso" below. XML names
    ''' are case-sensitive, so incoming documents must match each spelling exactly. An unset Date is
    ''' Date.MinValue and is written as 0001-01-01T00:00:00.
    ''' </summary>
    <DataMember, XmlAttribute("PCFechaSalida")>
    Public Property FechaSalida() As Date
        Get
            Return pcFechaSalida
        End Get
        Set(ByVal Value As Date)
            pcFechaSalida = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcFechaIngreso")>
    Public Property FechaIngreso() As Date
        Get
            Return pcFechaIngreso
        End Get
        Set(ByVal Value As Date)
            pcFechaIngreso = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcEscalafonNivel1")>
    Public Property EscalafonNivel1() As String
        Get
            Return pcEscalafonNivel1
        End Get
        Set(ByVal Value As String)
            pcEscalafonNivel1 = Value
        End Set
    End Property
    <DataMember, XmlAttribute("pcEscalafonNivel2")>
    Public Property EscalafonNivel2() As String
        Get
            Return pcEscalafonNivel2
        End Get
        Set(ByVal Value As String)
            pcEscalafonNivel2 = Value
        End Set
    End Property
    <DataMember, XmlAttribute("Direccion")>
    Public Property Direccion() As String
        Get
            Return direccionE
        End Get
        Set(ByVal Value As String)
            direccionE = Value
        End Set
    End Property

    <DataMember, XmlAttribute("Email")>
    Public Property Email() As String
        Get
            Return EmailE
        End Get
        Set(ByVal Value As String)
            EmailE = Value
        End Set
    End Property

#End Region
End Class
