Imports PrisaDex
Imports System.Web.Services
Imports System.Security.Cryptography
Imports System.Xml
Imports Logguer
Imports System.Web
Partial Public Class FRNKatios


    Public Function get_PrestamoxPersona(ByVal idKatios As String, ByVal nDoc As String) As XmlDocument


        Dim empresa As String = getEmpresaBDat()
        Dim misQueries As New GSQL(empresa)
        Dim miXmlDoc As New XmlDocument
        Dim sSQL As String
        Dim erId As Long
        Dim erDescripcion As String
        If idKatios IsNot Nothing Then idKatios = idKatios.Replace("'", "''")
        If nDoc IsNot Nothing Then nDoc = nDoc.Replace("'", "''")
        sSQL = "SELECT * FROM Prstms with(nolock) "
        sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc & "' "
        sSQL += "FOR XML AUTO, TYPE"

        If nDoc = "N" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "'  "
            sSQL += "FOR XML AUTO, TYPE"

        ElseIf nDoc = "NAC" Then
            sSQL = "SELECT distinct NDoc  FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "'  AND IdEstado <> 'CREADO' "
            sSQL += "FOR XML AUTO, TYPE"

        ElseIf nDoc Is Nothing Then
        ElseIf nDoc.ToUpper = "P" Then
            sSQL = "SELECT * FROM Prstms PR with(nolock)  "
            sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PR.IdPrestamo AND TP.IDKatios = PR.IdKatios   "
            sSQL += "WHERE TP.idKatios = '" & idKatios & "' AND TP.SubEstado = 'DESEMBOLSO' "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "C" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "' "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "CREPAG" Then


            'C-1398

            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "' "
            If Not nDoc.Split("-").GetValue(2).ToString.Equals("") Then
                sSQL += "AND (PGCodigo='" & nDoc.Split("-").GetValue(2) & "' OR PGCodigo IN (SELECT CodPagaduriaAux FROM PagaduriaVF WITH(NOLOCK) WHERE CodigoPag='" & nDoc.Split("-").GetValue(2) & "')) "
            End If
            If nDoc.Split("-").Count > 3 Then
                If Not nDoc.Split("-").GetValue(3).ToString.Equals("") Then
                    sSQL += "AND KAsociada='" & nDoc.Split("-").GetValue(3) & "' "
                End If
            End If
            sSQL += "FOR XML AUTO, TYPE"


        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "NDOCPAG" Then

            'C-1398            

            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc.Split("-").GetValue(1) & "' "
            If Not nDoc.Split("-").GetValue(2).ToString.Equals("") Then
                sSQL += "AND (PGCodigo='" & nDoc.Split("-").GetValue(2) & "' OR PGCodigo IN (SELECT CodPagaduriaAux FROM PagaduriaVF WITH(NOLOCK) WHERE CodigoPag='" & nDoc.Split("-").GetValue(2) & "')) "
            End If
            If nDoc.Split("-").Count > 3 Then
                If Not nDoc.Split("-").GetValue(3).ToString.Equals("") Then
                    sSQL += "AND KAsociada='" & nDoc.Split("-").GetValue(3) & "' "
                End If
            End If
            sSQL += "FOR XML AUTO, TYPE"


        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "CACTIVO" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "'  AND IdEstado = 'ACTIVO' "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "I" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND IdPrestamo = '" & nDoc.Split("-").GetValue(1) & "' "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "ECPR" Then
            sSQL = "SELECT NDoc FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Producto = '" & nDoc.Split("-").GetValue(1) & "'  group by NDoc  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "ECC" Then
            sSQL = "SELECT NDoc FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "'  group by NDoc  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "ECNDOC" Then
            sSQL = "SELECT NDoc FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc.Split("-").GetValue(1) & "'  group by NDoc  "
            sSQL += "FOR XML AUTO, TYPE"

        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "ACT" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc.Split("-").GetValue(1) & "'  AND IdEstado = 'ACTIVO'  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "INACT" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc.Split("-").GetValue(1) & "'  AND IdEstado = 'TERMINADO'  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "TOD" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND NDoc = '" & nDoc.Split("-").GetValue(1) & "' "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "ACTCR" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "'  AND IdEstado = 'ACTIVO'  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "INACTCR" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "'  AND IdEstado = 'TERMINADO'  "
            sSQL += "FOR XML AUTO, TYPE"
        ElseIf CStr(nDoc.Split("-").GetValue(0)) = "TODCR" Then
            sSQL = "SELECT * FROM Prstms with(nolock) "
            sSQL += "WHERE idKatios = '" & idKatios & "' AND Ctivo = '" & nDoc.Split("-").GetValue(1) & "' "
            sSQL += "FOR XML AUTO, TYPE"
        End If

        miXmlDoc = misQueries.sql_SeleccionRegistrosXML(sSQL, erId, erDescripcion)

        Return miXmlDoc

    End Function


    Public Function get_ProyVentaxPrestamo(idprestamo As String, sProcesos As String) As XmlDocument
        Dim empresa As String = getEmpresaBDat()
        Dim misQueries As New GSQL(empresa)
        Dim miXmlDoc As New XmlDocument
        Dim sSQL As String
        Dim erId As Long
        Dim erDescripcion As String
        If idprestamo IsNot Nothing Then idprestamo = idprestamo.Replace("'", "''")
        If sProcesos IsNot Nothing Then sProcesos = sProcesos.Replace("'", "''")
        Dim sIdKatios As String = Convert.ToString(Idkatios)
        If sIdKatios IsNot Nothing Then sIdKatios = sIdKatios.Replace("'", "''")
        sSQL = "select * from ProyVentas PV "
        sSQL += "INNER JOIN ProyVentasDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Proyecto = PVD.Proyecto  "
        sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Proyecto " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral IN('PROCESO','TERMINADO') AND TP.IdProceso='VENTA'  "

        sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' " _
            & "AND TP.SubEstado IN (SELECT value from SPLIT(',','" & sProcesos & "')) "
        sSQL += "FOR XML AUTO, TYPE"

        If sProcesos = "" Then
            sSQL = "select * from ProyVentas PV "
            sSQL += "INNER JOIN ProyVentasDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Proyecto = PVD.Proyecto  "
            sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Proyecto " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral IN('PROCESO','TERMINADO') AND TP.IdProceso='VENTA' "
            sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' "
            sSQL += "FOR XML AUTO, TYPE"
        End If

        miXmlDoc = misQueries.sql_SeleccionRegistrosXML(sSQL, erId, erDescripcion)
        Return miXmlDoc
    End Function

    Public Function get_ProyectosxPrestamo(ByVal idprestamo As String, sProcesos As String, sIdProceso As String) As XmlDocument
        Dim empresa As String = getEmpresaBDat()
        Dim misQueries As New GSQL(empresa)
        Dim miXmlDoc As New XmlDocument
        Dim sSQL As String
        Dim erId As Long
        Dim erDescripcion As String
        If idprestamo IsNot Nothing Then idprestamo = idprestamo.Replace("'", "''")
        If sProcesos IsNot Nothing Then sProcesos = sProcesos.Replace("'", "''")
        Dim sIdKatios As String = Convert.ToString(Idkatios)
        If sIdKatios IsNot Nothing Then sIdKatios = sIdKatios.Replace("'", "''")

        Select Case sIdProceso
            Case "VENTA"
                sSQL = "select * from ProyVentas PV "
                sSQL += "INNER JOIN ProyVentasDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='VENTA'  "

                sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' " _
                    & "AND TP.SubEstado IN (SELECT value from SPLIT(',','" & sProcesos & "')) "
                sSQL += "FOR XML AUTO, TYPE"

                If sProcesos = "" Then
                    sSQL = "select * from ProyVentas PV "
                    sSQL += "INNER JOIN ProyVentasDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                    sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='VENTA'  "
                    sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' "
                    sSQL += "FOR XML AUTO, TYPE"
                End If
            Case "NOVEDAD"
                sSQL = "select * from ProyNovedades PV "
                sSQL += "INNER JOIN ProyNovedadDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='NOVEDAD'  "

                sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' " _
                    & "AND TP.SubEstado IN (SELECT value from SPLIT(',','" & sProcesos & "')) "
                sSQL += "FOR XML AUTO, TYPE"

                If sProcesos = "" Then
                    sSQL = "select * from ProyNovedades PV "
                    sSQL += "INNER JOIN ProyNovedadDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                    sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='NOVEDAD'  "
                    sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' "
                    sSQL += "FOR XML AUTO, TYPE"
                End If

            Case "COMPRA"
                sSQL = "select * from ProyCompra PV "
                sSQL += "INNER JOIN ProyCompraDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='COMPRA'  "

                sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' " _
                    & "AND TP.SubEstado IN (SELECT value from SPLIT(',','" & sProcesos & "')) "
                sSQL += "FOR XML AUTO, TYPE"

                If sProcesos = "" Then
                    sSQL = "select * from ProyCompra PV "
                    sSQL += "INNER JOIN ProyCompraDetalle PVD on PV.IdKatios = PVD.IdKatios AND PV.Ctivo = PVD.Ctivo  "
                    sSQL += "INNER JOIN TProcesos TP ON TP.Ctivo = PV.Ctivo " _
            & "  AND TP.IDKatios =PV.IdKatios " _
            & " AND TP.EstadoGeneral = 'PROCESO' AND TP.IdProceso='COMPRA'  "
                    sSQL += "WHERE PVD.idKatios = '" & sIdKatios & "' AND IdPrestamo = '" & idprestamo & "' "
                    sSQL += "FOR XML AUTO, TYPE"
                End If
        End Select

        miXmlDoc = misQueries.sql_SeleccionRegistrosXML(sSQL, erId, erDescripcion)
        Return miXmlDoc
    End Function

End Class
