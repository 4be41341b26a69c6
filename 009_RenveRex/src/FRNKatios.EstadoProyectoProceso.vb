' Records a journal identifier and detail status against project rows, in a table chosen by a type
' code. Each method doubles single quotes in its string arguments and builds one UPDATE statement.
' The statement filters on the class's Idkatios value plus the keys passed in, and runs through a
' GSQL object opened on getEmpresaBDat. The header method sets IdDiario on project rows, and the
' detail method sets IdDiario together with StatusDetalle and DescripcionStatus on detail rows.
' The reversal method finds detail rows by IdDiario and rewrites only their status, and a type
' code matching no branch sends nothing to the database.
Imports PrisaDex
Imports ElraZo
Imports RenveRex.General
Imports mxFacturacion
Imports System.Xml

Imports System.ServiceModel
Imports System.Net.Http
Imports System.Runtime.Serialization.Json
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization

Partial Public Class FRNKatios
#Region "Rutinas2019"
    ''' <summary>
    ''' sTipoProyecto picks the header table: PROYVENTA to ProyVentas, PROYCOMPRA to ProyCompra,
    ''' PROYCAUSAR to ProyCausar, PROYPAGO to ProyPagos, PROYPAGOF to ProYPagoF. Every row matching
    ''' Idkatios, Ctivo, CodCtivo and Proyecto receives the same IdDiario, so the update can touch
    ''' zero, one or many rows.
    ''' </summary>
    Public Sub updateStatusProyectoProceso(ByVal sTipoProyecto As String, ByVal sIdDiario As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sProyecto As String)
        Dim oGSQL As New GSQL(getEmpresaBDat)
        Dim oDoctoFiscal As New XmlDocument
        Dim oQRY As Object
        Dim lNoProcesados As Long
        Dim sDescError As String
        ' Doubling quotes keeps each value inside its SQL literal, e.g. a'b is sent as 'a''b'
        ' rather than ending the string after a.
        sIdDiario = Replace(sIdDiario, "'", "''")
        sCtivo = Replace(sCtivo, "'", "''")
        sCodCtivo = Replace(sCodCtivo, "'", "''")
        sProyecto = Replace(sProyecto, "'", "''")
        If sTipoProyecto = "PROYVENTA" Then
            ' Idkatios comes from the class rather than the arguments, so it is escaped inline at
            ' each use instead of in the block above.
            oQRY = " UPDATE ProyVentas SET IdDiario = '" & sIdDiario & "' WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCOMPRA" Then
            oQRY = " UPDATE ProyCompra SET IdDiario = '" & sIdDiario & "' WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCAUSAR" Then
            oQRY = " UPDATE ProyCausar SET IdDiario = '" & sIdDiario & "' WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYPAGO" Then
            oQRY = " UPDATE ProyPagos SET IdDiario = '" & sIdDiario & "' WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYPAGOF" Then
            oQRY = " UPDATE ProYPagoF SET IdDiario = '" & sIdDiario & "' WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        End If
    End Sub
    ''' <summary>
    ''' The detail type codes end in DETALLE, and each code selects its own detail table and its own
    ''' set of filter columns. sID is optional because only the payment-detail branch reads it.
    ''' </summary>
    Public Sub updateStatusProyectoDetalleProceso(ByVal sTipoProyecto As String, ByVal sIdDiario As String, ByVal sCtivo As String, ByVal sCodCtivo As String, ByVal sProyecto As String, ByVal sIdPrestamo As String, ByVal iStatusDetalle As Integer, ByVal sDescripcionStatus As String, Optional ByVal sID As String = "")
        Dim oGSQL As New GSQL(getEmpresaBDat)
        Dim oDoctoFiscal As New XmlDocument
        Dim oQRY As Object
        Dim lNoProcesados As Long
        Dim sDescError As String
        sIdDiario = Replace(sIdDiario, "'", "''")
        sCtivo = Replace(sCtivo, "'", "''")
        sCodCtivo = Replace(sCodCtivo, "'", "''")
        sProyecto = Replace(sProyecto, "'", "''")
        sIdPrestamo = Replace(sIdPrestamo, "'", "''")
        sDescripcionStatus = Replace(sDescripcionStatus, "'", "''")
        sID = Replace(sID, "'", "''")
        ' iStatusDetalle is written without quotes because it is an Integer and is concatenated as
        ' a numeric literal, e.g. 3 becomes StatusDetalle = 3.
        If sTipoProyecto = "PROYVENTADETALLE" Then
            oQRY = " UPDATE ProyVentasDetalle SET IdDiario = '" & sIdDiario & "', DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND IdPrestamo = '" & sIdPrestamo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCOMPRADETALLE" Then
            oQRY = " UPDATE ProyCompraDetalle SET IdDiario = '" & sIdDiario & "', DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND IdPrestamo = '" & sIdPrestamo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCAUSARDETALLE" Then
            ' This branch filters only on Idkatios, IdPrestamo and Proyecto. sCtivo and sCodCtivo
            ' do not narrow it, so every row sharing those three keys is updated.
            oQRY = " UPDATE ProyCausarDetalle SET IdDiario = '" & sIdDiario & "', DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND IdPrestamo = '" & sIdPrestamo & "' AND Proyecto = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYPAGODETALLE" Then
            ' Only this branch adds ID = sID, which narrows the update to a single payment detail
            ' line when IDs are distinct.
            oQRY = " UPDATE ProyPagosDetalle SET IdDiario = '" & sIdDiario & "', DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND IdPrestamo = '" & sIdPrestamo & "' AND Proyecto = '" & sProyecto & "' AND ID='" & sID & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYPAGOFDETALLE" Then
            ' This table keys the project through the ProyectoPF column, so sProyecto is compared
            ' there instead of a Proyecto column.
            oQRY = " UPDATE ProyPagoFDetalle SET IdDiario = '" & sIdDiario & "', DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND Ctivo = '" & sCtivo & "' AND CodCtivo = '" & sCodCtivo & "' AND IdPrestamo = '" & sIdPrestamo & "' AND ProyectoPF = '" & sProyecto & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        End If
    End Sub
    ''' <summary>
    ''' Reversal works from the journal side: rows are found by Idkatios and IdDiario alone. Only
    ''' the status and its description are rewritten, and IdDiario itself is left in place.
    ''' </summary>
    Public Sub updateStatusProyectoDetalleReverso(ByVal sTipoProyecto As String, ByVal sIdDiario As String, ByVal iStatusDetalle As Integer, ByVal sDescripcionStatus As String)
        Dim oGSQL As New GSQL(getEmpresaBDat)
        Dim oDoctoFiscal As New XmlDocument
        Dim oQRY As Object
        Dim lNoProcesados As Long
        Dim sDescError As String
        sIdDiario = Replace(sIdDiario, "'", "''")
        sDescripcionStatus = Replace(sDescripcionStatus, "'", "''")
        If sTipoProyecto = "PROYVENTADETALLE" Then
            ' All detail rows tied to the same IdDiario change together, e.g. three sales lines
            ' posted under one journal entry all take the new status.
            oQRY = " UPDATE ProyVentasDetalle SET DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND IdDiario = '" & sIdDiario & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCOMPRADETALLE" Then
            oQRY = " UPDATE ProyCompraDetalle SET DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND IdDiario = '" & sIdDiario & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYCAUSARDETALLE" Then
            oQRY = " UPDATE ProyCausarDetalle SET DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND IdDiario = '" & sIdDiario & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        ElseIf sTipoProyecto = "PROYPAGODETALLE" Then
            ' The payment branch here matches on IdDiario only, not on ID. There is no
            ' PROYPAGOFDETALLE branch in this method, so that code falls through without an
            ' update.
            oQRY = " UPDATE ProyPagosDetalle SET DescripcionStatus='" & sDescripcionStatus & "', StatusDetalle = " & iStatusDetalle & " WHERE IdKatios ='" & Replace(Idkatios, "'", "''") & "' AND IdDiario = '" & sIdDiario & "' "
            oGSQL.SQL_EjecutaSentencia(oQRY, lNoProcesados, sDescError)
        End If
    End Sub
#End Region
End Class
