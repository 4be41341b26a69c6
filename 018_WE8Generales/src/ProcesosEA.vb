Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' WE8Generales.ProcesosEA, the name the web apps use, is PrisaDex.ProcesosEA (the process row and
''' its queries, kept in PrisaDex so that RenveRex reaches it too). addProcesosEa hands back the
''' same process it saved, so here it comes back under this name. Its XML type name is its own, so
''' that XmlSerializer tells it from the PrisaDex class; the row element stays "row".
''' </summary>
<Serializable()>
<DataContract>
<XmlRoot("row")>
<XmlType("ProcesosEAWE8")>
Public Class ProcesosEA
    Inherits PrisaDex.ProcesosEA

    Public Sub New(sIdkatios As String)
        MyBase.New(sIdkatios)
    End Sub

    Public Sub New()
    End Sub

    Public Shadows Function addProcesosEa(oProceso As ProcesosEA) As ProcesosEA
        Return DirectCast(MyBase.addProcesosEa(oProceso), ProcesosEA)
    End Function

End Class
