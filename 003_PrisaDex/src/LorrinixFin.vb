Imports System.Runtime.Serialization

''' <summary>
''' Company financial rates kept in Parametros.LorrinixFin.
''' </summary>
<Serializable(), DataContract()> Public Class LorrinixFin

    <DataMember()> Public Property DTF As Decimal
    <DataMember()> Public Property SMLV As Decimal
    <DataMember()> Public Property USURA As Decimal

End Class

''' <summary>
''' Technical data of the local installation kept in Parametros.LorrinixTec.
''' </summary>
<Serializable(), DataContract()> Public Class LorrinixTecnicos

    <DataMember()> Public Property FTPDescarga As String
    <DataMember()> Public Property FVERSIONLOCAL As Date
    <DataMember()> Public Property RVERSIONLOCAL As String

End Class
