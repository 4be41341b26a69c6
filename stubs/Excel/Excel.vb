' Stand-in for Excel driven through Office interop (Microsoft.Office.Interop.Excel, COM ProgId
' Excel.Application), which this machine lacks. Only the members the code calls; the workbooks
' are read and written by EPPlus.
Imports System.IO
Imports System.Runtime.InteropServices
Imports OfficeOpenXml

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlSheetType
        xlWorksheet = -4167
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean
        Public ReadOnly Property Workbooks As Workbooks
        Public Property ActiveWorkbook As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>The cells of the active workbook's active sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Dim oPaquete As ExcelPackage = ActiveWorkbook.Paquete
                Return New Range(oPaquete.Workbook.Worksheets(oPaquete.Workbook.View.ActiveTab + 1).Cells)
            End Get
        End Property

        Public Sub Quit()
            For Each oLibro As Workbook In Workbooks.Libros
                oLibro.Paquete.Dispose()
            Next
            Workbooks.Libros.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly oApp As Application
        Friend ReadOnly Libros As New List(Of Workbook)

        Friend Sub New(ByVal oApp As Application)
            Me.oApp = oApp
        End Sub

        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            Return Agregar(New ExcelPackage(New FileInfo(Filename)))
        End Function

        ''' <summary>A new workbook with one empty sheet, as Excel makes it.</summary>
        Public Function Add() As Workbook
            Dim oPaquete As New ExcelPackage()
            oPaquete.Workbook.Worksheets.Add("Hoja1")
            Return Agregar(oPaquete)
        End Function

        Private Function Agregar(ByVal oPaquete As ExcelPackage) As Workbook
            Dim oLibro As New Workbook(oApp, oPaquete)
            Libros.Add(oLibro)
            oApp.ActiveWorkbook = oLibro
            Return oLibro
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly Paquete As ExcelPackage
        Public ReadOnly Property Sheets As Sheets

        Friend Sub New(ByVal oApp As Application, ByVal oPaquete As ExcelPackage)
            Paquete = oPaquete
            Sheets = New Sheets(oApp, Me)
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Sheets
            End Get
        End Property

        Public Sub Save()
            Paquete.Save()
        End Sub
    End Class

    Public Class Sheets
        Private ReadOnly oApp As Application
        Private ReadOnly oLibro As Workbook

        Friend Sub New(ByVal oApp As Application, ByVal oLibro As Workbook)
            Me.oApp = oApp
            Me.oLibro = oLibro
        End Sub

        ''' <summary>A sheet by its 1-based position or its name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                Dim oHojas As ExcelWorksheets = oLibro.Paquete.Workbook.Worksheets
                Return New Worksheet(oApp, oLibro, If(TypeOf Index Is String, oHojas(CStr(Index)), oHojas(CInt(Index))))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return oLibro.Paquete.Workbook.Worksheets.Count
            End Get
        End Property

        ''' <summary>Adds an empty sheet after After; at the end when it is not given.</summary>
        Public Function Add(Optional ByVal After As Object = Nothing, Optional ByVal Count As Object = Nothing, Optional ByVal Type As Object = Nothing) As Worksheet
            Dim oHojas As ExcelWorksheets = oLibro.Paquete.Workbook.Worksheets
            Dim iNumero As Integer = oHojas.Count + 1
            While oHojas.Any(Function(h) h.Name = "Hoja" & iNumero)
                iNumero += 1
            End While
            Dim oNueva As ExcelWorksheet = oHojas.Add("Hoja" & iNumero)
            If After IsNot Nothing Then oHojas.MoveAfter(oNueva.Name, DirectCast(After, Worksheet).Name)
            Return New Worksheet(oApp, oLibro, oNueva)
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly oLibro As Workbook
        Private ReadOnly oHoja As ExcelWorksheet
        Public ReadOnly Property Application As Application

        Friend Sub New(ByVal oApp As Application, ByVal oLibro As Workbook, ByVal oHoja As ExcelWorksheet)
            Application = oApp
            Me.oLibro = oLibro
            Me.oHoja = oHoja
        End Sub

        Public Property Name As String
            Get
                Return oHoja.Name
            End Get
            Set(ByVal value As String)
                oHoja.Name = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(oHoja.Cells)
            End Get
        End Property

        ''' <summary>Whole columns by address, such as "B:B".</summary>
        Public ReadOnly Property Columns(ByVal Address As String) As Range
            Get
                Return New Range(oHoja.Cells(Address))
            End Get
        End Property

        ''' <summary>Saves the whole workbook that holds this sheet under a new name.</summary>
        Public Sub SaveAs(ByVal Filename As String)
            oLibro.Paquete.SaveAs(New FileInfo(Filename))
        End Sub
    End Class

    Public Class Range
        Private ReadOnly oRango As ExcelRange

        Friend Sub New(ByVal oRango As ExcelRange)
            Me.oRango = oRango
        End Sub

        ''' <summary>One cell, by row and column from 1; setting it sets the cell's value.</summary>
        Default Public Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
            Get
                Return New Range(oRango(CInt(RowIndex), CInt(ColumnIndex)))
            End Get
            Set(ByVal value As Object)
                oRango(CInt(RowIndex), CInt(ColumnIndex)).Value = If(TypeOf value Is Range, DirectCast(value, Range).Value, value)
            End Set
        End Property

        Public Property Value As Object
            Get
                Return oRango.Value
            End Get
            Set(ByVal value As Object)
                oRango.Value = value
            End Set
        End Property

        Public Property NumberFormat As String
            Get
                Return oRango.Style.Numberformat.Format
            End Get
            Set(ByVal value As String)
                oRango.Style.Numberformat.Format = value
            End Set
        End Property
    End Class

End Namespace
