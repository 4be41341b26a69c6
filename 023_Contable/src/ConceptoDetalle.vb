Imports System.Runtime.Serialization

Namespace Negocio

    ''' <summary>One concept of a variable installment (DetalleVar) and its value, as text.</summary>
    <Serializable(), DataContract()>
    Public Class ConceptoDetalle
        <DataMember()> Public Property concepto As String
        <DataMember()> Public Property valor As String
    End Class

End Namespace
