' Writes detail rows of a transaction register to SQL Server through the SP_ADDDetalleRegistroTRX
' stored procedure, reusing one command supplied by the caller. registrarMasivoDTRX walks a list
' and hands each item to registrarDetalleTRX. That method rebuilds the parameter set on the same
' command and runs it via GSQL. Errors come back through the ByRef lError and dError pair, and the
' batch stops at the first nonzero code.
Imports PrisaDex
Imports System.Xml.Serialization
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Data.Odbc
Imports System.Web.Services


Public Class NDiario
    Private gsIdLorrinix As String
    Private gsConexion As String
    Private goGlobales As Globales

    Public Sub New(ByVal isConexion As String, ByVal isIdLorrinix As String)
        gsConexion = isConexion
        gsIdLorrinix = isIdLorrinix
    End Sub

    ''' <summary>
    ''' Sets only the identifier; gsConexion keeps its default of Nothing with this constructor.
    ''' </summary>
    Public Sub New(ByVal isIdLorrinix As String)
        gsIdLorrinix = isIdLorrinix
    End Sub

    ''' <summary>
    ''' Rows are sent in list order. With three items where the second fails, the first has already
    ''' been executed, the loop exits after the second, and the third is never sent. An empty list
    ''' sends nothing and leaves lError as it was passed in.
    ''' </summary>
    Public Sub registrarMasivoDTRX(ByVal oCmdEjecutar As SqlCommand, ByVal oListaDTRX As List(Of DetalleRegistroTRX), Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")
        For Each oDetalleTRX As DetalleRegistroTRX In oListaDTRX
            registrarDetalleTRX(oCmdEjecutar, oDetalleTRX, lError, dError)
            If lError <> 0 Then
                Exit Sub
            End If
        Next
    End Sub
    Public Sub registrarDetalleTRX(ByVal oCmdEjecutar As SqlCommand, ByVal oDetalleTRX As DetalleRegistroTRX, Optional ByRef lError As Long = 0, Optional ByRef dError As String = "")
        Dim osql As New GSQL(gsConexion)
        Dim oParam As New SqlParameter
        ' Needed because the same command is reused for every row; without clearing, the Add calls
        ' below would append a second set of parameters next to the previous row's.
        oCmdEjecutar.Parameters.Clear()

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDDetalleRegistroTRX"

        oParam = oCmdEjecutar.Parameters.Add("@IdLorrinix", SqlDbType.VarChar)
        oParam.Value = gsIdLorrinix
        oParam = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.BigInt)
        oParam.Value = oDetalleTRX.IdDiario
        oParam = oCmdEjecutar.Parameters.Add("@DIDesc1", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Data1
        oParam = oCmdEjecutar.Parameters.Add("@DIDesc2", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Data2
        oParam = oCmdEjecutar.Parameters.Add("@DIDesc3", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Data3
        oParam = oCmdEjecutar.Parameters.Add("@DIDesc4", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Data4
        oParam = oCmdEjecutar.Parameters.Add("@DIDesc5", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Data5
        ' Fecha1 to Fecha3 go as DateTime, ValorR1 to ValorR3 as Decimal and ValorE1 to ValorE3 as
        ' Int, so the property values must convert to those types when the command runs.
        oParam = oCmdEjecutar.Parameters.Add("@DIFecha1", SqlDbType.DateTime)
        oParam.Value = oDetalleTRX.Fecha1
        oParam = oCmdEjecutar.Parameters.Add("@DIFecha2", SqlDbType.DateTime)
        oParam.Value = oDetalleTRX.Fecha2
        oParam = oCmdEjecutar.Parameters.Add("@DIFecha3", SqlDbType.DateTime)
        oParam.Value = oDetalleTRX.Fecha3
        oParam = oCmdEjecutar.Parameters.Add("@DIValorR1", SqlDbType.Decimal)
        oParam.Value = oDetalleTRX.ValorR1
        oParam = oCmdEjecutar.Parameters.Add("@DIValorR2", SqlDbType.Decimal)
        oParam.Value = oDetalleTRX.ValorR2
        oParam = oCmdEjecutar.Parameters.Add("@DIValorR3", SqlDbType.Decimal)
        oParam.Value = oDetalleTRX.ValorR3
        oParam = oCmdEjecutar.Parameters.Add("@DIValorE1", SqlDbType.Int)
        oParam.Value = oDetalleTRX.ValorE1
        oParam = oCmdEjecutar.Parameters.Add("@DIValorE2", SqlDbType.Int)
        oParam.Value = oDetalleTRX.ValorE2
        oParam = oCmdEjecutar.Parameters.Add("@DIValorE3", SqlDbType.Int)
        oParam.Value = oDetalleTRX.ValorE3
        oParam = oCmdEjecutar.Parameters.Add("@DIRef1", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Ref1
        oParam = oCmdEjecutar.Parameters.Add("@DIRef2", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Ref2
        oParam = oCmdEjecutar.Parameters.Add("@DITipoReg", SqlDbType.VarChar)
        oParam.Value = oDetalleTRX.Tipo

        ' lError and dError are passed on by reference, so whatever GSQL reports reaches
        ' registrarMasivoDTRX, which checks it after each row.
        osql.sql_EjecutaSPQuery(oCmdEjecutar, lError, dError)
    End Sub

End Class
