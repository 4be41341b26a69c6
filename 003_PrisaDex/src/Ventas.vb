''' <summary>
''' Holds values as plain properties: strings for Prod, IUEmpresa, TDocIUEmpresa, Prestamo,
''' CuentaMemo, CuentaCTA and IdEstado, and an Integer for Aprox. Every property only stores and
''' returns its backing field, with no validation, defaults or links between values. Having no
''' constructor, a new instance starts with every string Nothing and Aprox at 0. It carries none of
''' the Serializable, DataContract or Xml attributes that Solicitud uses, so no XML or contract name
''' differs from a property name.
''' </summary>
Public Class Ventas

    Private sProd As String
    Private sIUEmpresa As String
    Private sTDocIUEmpresa As String
    Private sPrestamo As String

    Private iAprox As Integer
    Private sCuentaMemo As String
    Private sCuentaCTA As String
    Private gsIdEstado As String

    Public Property IdEstado As String
        Get
            Return gsIdEstado
        End Get
        Set(value As String)
            gsIdEstado = value
        End Set
    End Property

    Public Property CuentaCTA As String
        Get
            Return sCuentaCTA
        End Get
        Set(value As String)
            sCuentaCTA = value
        End Set
    End Property

    Public Property CuentaMemo As String
        Get
            Return sCuentaMemo
        End Get
        Set(value As String)
            sCuentaMemo = value
        End Set
    End Property

    Public Property Aprox As Integer
        Get
            Return iAprox
        End Get
        Set(value As Integer)
            iAprox = value
        End Set
    End Property

    Public Property Prestamo As String
        Get
            Return sPrestamo
        End Get
        Set(value As String)
            sPrestamo = value
        End Set
    End Property

    Public Property Prod As String
        Get
            Return sProd
        End Get
        Set(value As String)
            sProd = value
        End Set
    End Property

    Public Property IUEmpresa As String
        Get
            Return sIUEmpresa
        End Get
        Set(value As String)
            sIUEmpresa = value
        End Set
    End Property

    Public Property TDocIUEmpresa As String
        Get
            Return sTDocIUEmpresa
        End Get
        Set(value As String)
            sTDocIUEmpresa = value
        End Set
    End Property

End Class
