Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Load of the server: CPU, memory (GB) and its drives.
''' </summary>
<Serializable> <DataContract()> Public Class Performance

    <DataMember()> Public Property CPU As New CPUInfo
    <DataMember()> Public Property Memory As New MemoryInfo
    <DataMember()> Public Property Devices As New List(Of Device)

    <Serializable> <DataContract()> Public Class CPUInfo
        <DataMember()> Public Property CPUCounter As String
    End Class

    <Serializable> <DataContract()> Public Class MemoryInfo
        <DataMember()> Public Property TotalMemory As Double
        <DataMember()> Public Property DisponibleMemory As Double
    End Class

End Class

''' <summary>
''' A drive of the server, sizes in GB.
''' </summary>
<Serializable> <DataContract()> Public Class Device

    <DataMember()> Public Property Name As String
    <DataMember()> Public Property TotalSize As Double
    <DataMember()> Public Property TotalFreeSpace As Double

End Class

''' <summary>
''' A process running on the server, memory in MB.
''' </summary>
<Serializable> <DataContract()> Public Class ProcessServer

    <DataMember()> Public Property ID As Integer
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property Description As String
    <DataMember()> Public Property Memory As Double
    <DataMember()> Public Property Working As Boolean
    <DataMember()> Public Property Initialized As String

End Class
