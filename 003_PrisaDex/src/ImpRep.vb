Imports System.Runtime.Serialization

''' <summary>
''' A request to print one of the company's administrative reports, as Documentos'
''' generarArchivos receives it (its "rep" JSON object) for FRNKatios.generarReporte.
''' </summary>
<Serializable> <DataContract()> Public Class ImpRep

    <DataMember()> Public Property IdKatios As String

End Class
