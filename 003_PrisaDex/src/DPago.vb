' Holds five values for serialization: a flag, two strings and two Double amounts. XmlSerializer
' writes each property as an attribute of a DPPAGO element, and the DataContract serializer writes
' the same properties under their property names.
Imports System.Xml
Imports System.Xml.Serialization
<Serializable()> _
<XmlRoot("DPPAGO")> _
<System.Runtime.Serialization.DataContract()> _
Public Class DPago


    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor to build instances while reading.
    ''' Nothing is set here, so Aplica starts False, both amounts start at 0 and the strings start
    ''' as Nothing.
    ''' </summary>
    Public Sub New()

    End Sub
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Aplica")> Public Property Aplica As Boolean
        Get
            Return gbAplica
        End Get
        Set(value As Boolean)
            gbAplica = value
        End Set
    End Property
    Private gbAplica As Boolean

    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Credito")> Public Property Credito As String
        Get
            Return gsCredito
        End Get
        Set(value As String)
            gsCredito = value
        End Set
    End Property
    Private gsCredito As String
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("Descripcion")> Public Property Descripcion As String
        Get
            Return gsDescripcion
        End Get
        Set(value As String)
            gsDescripcion = value
        End Set
    End Property
    Private gsDescripcion As String
    ''' <summary>
    ''' ValorC and ValorP keep their short wire names through XmlAttribute, so renaming either
    ''' property changes only the DataContract name.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("ValorC")> Public Property ValorC As Double
        Get
            Return gdValorCuota
        End Get
        Set(value As Double)
            gdValorCuota = value
        End Set
    End Property
    Private gdValorCuota As Double
    <System.Runtime.Serialization.DataMember()> _
    <XmlAttribute("ValorP")> Public Property ValorP As Double
        Get
            Return gdValorPago
        End Get
        Set(value As Double)
            gdValorPago = value
        End Set
    End Property
    Private gdValorPago As Double

End Class
