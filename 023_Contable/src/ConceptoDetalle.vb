Namespace Negocio

    ''' <summary>One concept of a variable installment (DetalleVar) and its value, as text.</summary>
    <Serializable()>
    Public Class ConceptoDetalle
        Public Property concepto As String
        Public Property valor As String
    End Class

End Namespace
