''' <summary>
''' Plain holder with no serialization attributes. All five values are free text, and none is
''' checked when set.
''' </summary>
Public Class VbusuariosSistema

    Private aSidLorrinix As String
    Private aSTDoc As String
    Private aSNDoc As String
    Private aSNomPerfil As String
    Private aSProcesos As String

    ''' <summary>
    ''' The lowercase i differs from Solicitud.IdLorrinix. XML and contract names are
    ''' case-sensitive, so the two do not match each other by name.
    ''' </summary>
    Public Property idLorrinix() As String
        Get
            Return aSidLorrinix
        End Get
        Set(ByVal value As String)
            aSidLorrinix = value
        End Set
    End Property

    Public Property TDoc() As String
        Get
            Return aSTDoc
        End Get
        Set(ByVal value As String)
            aSTDoc = value
        End Set
    End Property

    Public Property NDoc() As String
        Get
            Return aSNDoc
        End Get
        Set(ByVal value As String)
            aSNDoc = value
        End Set
    End Property

    Public Property NomPerfil() As String
        Get
            Return aSNomPerfil
        End Get
        Set(ByVal value As String)
            aSNomPerfil = value
        End Set
    End Property

    Public Property Procesos() As String
        Get
            Return aSProcesos
        End Get
        Set(ByVal value As String)
            aSProcesos = value
        End Set
    End Property

    ' idKatios is the same id under the company's other name.
    <System.Xml.Serialization.XmlIgnore()> Public Property idKatios As String
        Get
            Return idLorrinix
        End Get
        Set(value As String)
            idLorrinix = value
        End Set
    End Property
End Class
