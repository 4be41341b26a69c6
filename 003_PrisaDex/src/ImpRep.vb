Imports System.Runtime.Serialization

''' <summary>
''' A request to print one of the company's administrative reports, as Documentos'
''' generarArchivos receives it (its "rep" JSON object) for FRNKatios.generarReporte.
''' </summary>
<Serializable> <DataContract()> Public Class ImpRep

    <DataMember()> Public Property IdKatios As String
    ' The template Docs\Tipo\Plantilla.xsl (Docs\REP when Tipo is empty), the XML it prints
    ' (Datos) and the PDF it writes, LocalStorage\Carpeta\Archivo.pdf.
    <DataMember()> Public Property Tipo As String
    <DataMember()> Public Property Plantilla As String
    <DataMember()> Public Property Datos As String
    <DataMember()> Public Property Carpeta As String
    <DataMember()> Public Property Archivo As String

End Class
