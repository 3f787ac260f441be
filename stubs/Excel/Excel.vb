' Stand-in for Excel's automation objects (Microsoft.Office.Interop.Excel), which need Excel
' and COM. Only the members that the program calls are here; they hand the real work on to
' ClosedXML, so SaveAs writes a real .xlsx.
Imports ClosedXML.Excel

Public Enum Constants
    xlCenter = -4108
End Enum

Public Enum XlLineStyle
    xlContinuous = 1
End Enum

Public Enum XlBorderWeight
    xlThin = 2
End Enum

Public Enum XlColorIndex
    xlColorIndexAutomatic = -4105
End Enum

''' <summary>Excel itself: Range and Columns act on the active sheet of the workbook last added.</summary>
Public Class Application
    Friend LastBook As Workbook

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return New Workbooks(Me)
        End Get
    End Property

    Public Function Range(address As String) As Range
        Return New Range(LastBook.Active.Range(address.Replace(" ", "")))
    End Function

    Public Function Columns(address As String) As Range
        Return Range(address)
    End Function

    Public Sub Quit()
        LastBook = Nothing
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly app As Application

    Friend Sub New(app As Application)
        Me.app = app
    End Sub

    Public Function Add() As Workbook
        app.LastBook = New Workbook()
        Return app.LastBook
    End Function
End Class

''' <summary>A workbook: a new one holds one sheet, which is active.</summary>
Public Class Workbook
    Friend ReadOnly Book As New XLWorkbook()
    Friend Active As IXLWorksheet
    Friend Added As Integer = 1

    Friend Sub New()
        Active = Book.Worksheets.Add("Hoja1")
    End Sub

    Public ReadOnly Property Sheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    Public ReadOnly Property ActiveSheet As Worksheet
        Get
            Return New Worksheet(Me, Active)
        End Get
    End Property

    Public Sub SaveAs(path As String)
        Book.SaveAs(path)
    End Sub
End Class

''' <summary>The sheets of a workbook, by position from 1.</summary>
Public Class Sheets
    Private ReadOnly owner As Workbook

    Friend Sub New(owner As Workbook)
        Me.owner = owner
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As Worksheet
        Get
            Return New Worksheet(owner, owner.Book.Worksheet(index))
        End Get
    End Property

    ''' <summary>Inserts a new sheet before the active one and makes it active.</summary>
    Public Function Add() As Worksheet
        owner.Added += 1
        owner.Active = owner.Book.Worksheets.Add("Hoja" & owner.Added, owner.Active.Position)
        Return New Worksheet(owner, owner.Active)
    End Function
End Class

Public Class Worksheet
    Private ReadOnly owner As Workbook
    Private ReadOnly sheet As IXLWorksheet

    Friend Sub New(owner As Workbook, sheet As IXLWorksheet)
        Me.owner = owner
        Me.sheet = sheet
    End Sub

    Public Property Name As String
        Get
            Return sheet.Name
        End Get
        Set(value As String)
            sheet.Name = value
        End Set
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
        End Get
    End Property

    Public Sub Activate()
        owner.Active = sheet
    End Sub
End Class

Public Class Range
    Private ReadOnly cellRange As IXLRange

    Friend Sub New(cellRange As IXLRange)
        Me.cellRange = cellRange
    End Sub

    ''' <summary>The cell at row and column, counted from the range's first cell; assigning sets its value.</summary>
    Default Public Property Item(row As Integer, column As Integer) As Object
        Get
            Return New Range(cellRange.Cell(row, column).AsRange())
        End Get
        Set(value As Object)
            ' Excel keeps a date-time written with a "T" (the CFDI's own form) as text, where
            ' ClosedXML's Value would read it as a date; other values go in as Excel reads them.
            If TypeOf value Is String AndAlso value.Contains("T") AndAlso Date.TryParse(value, Nothing) Then
                cellRange.Cell(row, column).SetValue(Of String)(value)
            Else
                cellRange.Cell(row, column).Value = value
            End If
        End Set
    End Property

    Public WriteOnly Property Formula As String
        Set(value As String)
            For Each c As IXLCell In cellRange.Cells()
                c.FormulaA1 = value
            Next
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(cellRange)
        End Get
    End Property

    Public WriteOnly Property HorizontalAlignment As Constants
        Set(value As Constants)
            If value = Constants.xlCenter Then cellRange.Style.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        End Set
    End Property

    Public Sub BorderAround(LineStyle As XlLineStyle, Weight As XlBorderWeight, ColorIndex As XlColorIndex, Color As Object)
        If LineStyle = XlLineStyle.xlContinuous AndAlso Weight = XlBorderWeight.xlThin Then
            cellRange.Style.Border.OutsideBorder = XLBorderStyleValues.Thin
        End If
    End Sub

    ''' <summary>The same cells, taken column by column.</summary>
    Public ReadOnly Property Columns As Range
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Fits each column's width to what the range's rows hold.</summary>
    Public Sub AutoFit()
        SheetColumns().AdjustToContents(cellRange.FirstRow().RowNumber(), cellRange.LastRow().RowNumber())
    End Sub

    Public WriteOnly Property NumberFormat As String
        Set(value As String)
            cellRange.Style.NumberFormat.Format = value
        End Set
    End Property

    Public WriteOnly Property ColumnWidth As Double
        Set(value As Double)
            SheetColumns().Width = value
        End Set
    End Property

    ''' <summary>The whole sheet columns that the range spans.</summary>
    Private Function SheetColumns() As IXLColumns
        Return cellRange.Worksheet.Columns(cellRange.FirstColumn().ColumnNumber(), cellRange.LastColumn().ColumnNumber())
    End Function
End Class

Public Class Font
    Private ReadOnly cellRange As IXLRange

    Friend Sub New(cellRange As IXLRange)
        Me.cellRange = cellRange
    End Sub

    Public WriteOnly Property Bold As Boolean
        Set(value As Boolean)
            cellRange.Style.Font.Bold = value
        End Set
    End Property
End Class
