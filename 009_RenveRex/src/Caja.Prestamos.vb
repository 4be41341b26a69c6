Imports System.Data.SqlClient
Imports System.Xml
Imports PrisaDex

Partial Public Class Caja

    ''' <summary>
    ''' Administrativo's operation with the journal entry created in the caller's oCmdEjecutar
    ''' transaction, which the caller commits or rolls back.
    ''' </summary>
    Public Function AdministrativoTrx(ByVal idfecha As Date, ByVal isTDocBen As String, ByVal isNDocBen As String, ByVal isDescripcion As String, ByVal ixCategorias As XmlDocument, ByVal idTotal As Double, ByVal isCuentaOrigen As String, ByVal idTasa As Decimal, ByVal isTransaccion As String, ByVal isRef2 As String, ByVal isDato1 As String, ByVal isDato2 As String, ByVal xParametros As XmlDocument, ByVal ioSolicitud As Solicitud, ByVal oCmdEjecutar As SqlCommand) As XmlDocument
        Return Administrativo(idfecha, isTDocBen, isNDocBen, isDescripcion, ixCategorias, idTotal, isCuentaOrigen, idTasa, isTransaccion, isRef2, isDato1, isDato2, xParametros, ioSolicitud, oCmdEjecutar:=oCmdEjecutar)
    End Function

End Class
