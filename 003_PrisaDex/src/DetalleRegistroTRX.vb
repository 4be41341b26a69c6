''' <summary>
''' Holds one record in generic slots: five text values, two references, three dates, three real
''' values and three whole-number values, plus IdDiario and Tipo. Unlike the other classes it has no
''' serialization attributes, so it is filled and read only through its public properties. Each
''' property stores its value unchanged except ValorE2 and ValorE3. These take a Double but keep an
''' Integer, so what a caller reads back can differ from what it wrote.
''' </summary>
Public Class DetalleRegistroTRX

    ''' <summary>
    ''' No field is initialised, so strings start as Nothing, dates as Date.MinValue and numbers as
    ''' 0 until a caller assigns them.
    ''' </summary>
    Private gsIdDiario As String
    Private gsData1 As String
    Private gsRef1 As String
    Private gsRef2 As String
    Private gsData2 As String
    Private gsData3 As String
    Private gsData4 As String
    Private gsData5 As String
    Private gdFecha1 As Date
    Private gdFecha2 As Date
    Private gdFecha3 As Date
    Private gdValorR1 As Double
    Private gdValorR2 As Double
    Private gdValorR3 As Double
    Private giValorE1 As Integer
    Private giValorE2 As Integer
    Private giValorE3 As Integer
    Private gsTipo As String




    Property Tipo() As String
        Get
            Return gsTipo
        End Get
        Set(ByVal value As String)
            gsTipo = value
        End Set
    End Property

    ''' <summary>
    ''' ValorE1 is Integer on both sides, so the property itself does no rounding.
    ''' </summary>
    Property ValorE1() As Integer
        Get
            Return giValorE1
        End Get
        Set(ByVal value As Integer)
            giValorE1 = value
        End Set
    End Property

    ''' <summary>
    ''' The setter rounds through CInt, which uses banker's rounding: 2.5 is stored as 2, 3.5 as 4
    ''' and 2.7 as 3. The getter then widens the stored Integer back to Double. A value outside the
    ''' Integer range raises OverflowException instead of being stored.
    ''' </summary>
    Property ValorE2() As Double
        Get
            Return giValorE2
        End Get
        Set(ByVal value As Double)
            giValorE2 = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' ValorE3 follows the same CInt rounding and overflow rule as ValorE2, so reading it right
    ''' after writing 7.5 gives 8, not 7.5.
    ''' </summary>
    Property ValorE3() As Double
        Get
            Return giValorE3
        End Get
        Set(ByVal value As Double)
            giValorE3 = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' The ValorR properties keep full Double precision with no rounding, unlike the ValorE group.
    ''' </summary>
    Property ValorR3() As Double
        Get
            Return gdValorR3
        End Get
        Set(ByVal value As Double)
            gdValorR3 = value
        End Set
    End Property

    Property ValorR2() As Double
        Get
            Return gdValorR2
        End Get
        Set(ByVal value As Double)
            gdValorR2 = value
        End Set
    End Property

    Property ValorR1() As Double
        Get
            Return gdValorR1
        End Get
        Set(ByVal value As Double)
            gdValorR1 = value
        End Set
    End Property


    Property Fecha3() As Date
        Get
            Return gdFecha3
        End Get
        Set(ByVal value As Date)
            gdFecha3 = value
        End Set
    End Property


    Property Fecha2() As Date
        Get
            Return gdFecha2
        End Get
        Set(ByVal value As Date)
            gdFecha2 = value
        End Set
    End Property


    Property Fecha1() As Date
        Get
            Return gdFecha1
        End Get
        Set(ByVal value As Date)
            gdFecha1 = value
        End Set
    End Property

    Property IdDiario() As String
        Get
            Return gsIdDiario
        End Get
        Set(ByVal value As String)
            gsIdDiario = value
        End Set
    End Property

    Property Data1() As String
        Get
            Return gsData1
        End Get
        Set(ByVal value As String)
            gsData1 = value
        End Set
    End Property

    Property Data2() As String
        Get
            Return gsData2
        End Get
        Set(ByVal value As String)
            gsData2 = value
        End Set
    End Property

    Property Data3() As String
        Get
            Return gsData3
        End Get
        Set(ByVal value As String)
            gsData3 = value
        End Set

    End Property

    Property Data4() As String
        Get
            Return gsData4
        End Get
        Set(ByVal value As String)
            gsData4 = value
        End Set

    End Property

    Property Data5() As String
        Get
            Return gsData5
        End Get
        Set(ByVal value As String)
            gsData5 = value
        End Set

    End Property


    Property Ref1() As String
        Get
            Return gsRef1
        End Get
        Set(ByVal value As String)
            gsRef1 = value
        End Set
    End Property

    Property Ref2() As String
        Get
            Return gsRef2
        End Get
        Set(ByVal value As String)
            gsRef2 = value
        End Set
    End Property

End Class
