' Stand-in for NetOffice.ExcelApi (Excel automation), outside code that no registry serves, written
' from its callers. Excel is not here: the members below hand on to NPOI, which reads and writes the
' .xls (BIFF8) and .xlsx files themselves. A workbook made by Workbooks.Add is a .xls workbook.

Imports System.Runtime.InteropServices
Imports NetOffice.ExcelApi.Enums
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace NetOffice.ExcelApi.Enums

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlLineStyleNone = -4142
    End Enum

End Namespace

Namespace NetOffice.ExcelApi

    Public Class Application
        Implements IDisposable

        Public Sub New()
            Me.Workbooks = New Workbooks(Me)
        End Sub

        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean
        Public ReadOnly Property Workbooks As Workbooks
        Friend Property ActiveSheet As Worksheet

        ''' <summary>Every column of the active sheet.</summary>
        Public ReadOnly Property Columns As Range
            Get
                ' Only Worksheet.Select sets ActiveSheet in this stub, so before any Select this
                ' range has no sheet, while in Excel a workbook just added or opened is already
                ' active. The -1 bounds make GetCells yield nothing, so only AutoFit acts on this
                ' range.
                Return New Range(Me.ActiveSheet, 0, 0, -1, -1)
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub, whereas NetOffice's Dispose releases the COM proxies it
        ''' holds.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class Workbooks

        Private ReadOnly _Application As Application

        Friend Sub New(application As Application)
            Me._Application = application
        End Sub

        Public Function Add() As Workbook
            Dim book As IWorkbook = New NPOI.HSSF.UserModel.HSSFWorkbook()
            book.CreateSheet("Feuil1")
            Return New Workbook(Me._Application, book, Nothing)
        End Function

        Public Function Open(fileName As String) As Workbook
            Try
                Using fs As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read)
                    Return New Workbook(Me._Application, WorkbookFactory.Create(fs), fileName)
                End Using
            Catch ex As IO.IOException
                Throw New COMException(ex.Message, ex)
            End Try
        End Function

    End Class

    Public Class Workbook

        Private _FileName As String
        Private ReadOnly _Styles As New Dictionary(Of String, ICellStyle)

        Friend Sub New(application As Application, book As IWorkbook, fileName As String)
            Me.Application = application
            Me.Book = book
            Me._FileName = fileName
            Me.Worksheets = New Sheets(Me)
        End Sub

        Friend ReadOnly Property Application As Application
        Friend ReadOnly Property Book As IWorkbook
        Public ReadOnly Property Worksheets As Sheets

        ''' <summary>
        ''' A workbook from Workbooks.Add has no file name until SaveAs, so this Save then fails in
        ''' FileStream, whereas Excel saves a new workbook under a default name in the current
        ''' folder.
        ''' </summary>
        Public Sub Save()
            Using fs As New IO.FileStream(Me._FileName, IO.FileMode.Create, IO.FileAccess.Write)
                Me.Book.Write(fs, False)
            End Using
        End Sub

        Public Sub SaveAs(fileName As String)
            Me._FileName = fileName
            Me.Save()
        End Sub

        ''' <summary>
        ''' Omitting saveChanges closes without saving here, and DisplayAlerts is never read; Excel
        ''' asks the user whether to save a changed workbook when the argument is omitted and alerts
        ''' are shown.
        ''' </summary>
        Public Sub Close(Optional saveChanges As Boolean = False)
            If saveChanges Then Me.Save()
            Me.Book.Close()
        End Sub

        ''' <summary>Gives the cell a style like its own with one change, one style per change.</summary>
        Friend Sub Restyle(cell As ICell, change As String, modify As Action(Of ICellStyle))
            Dim key As String = cell.CellStyle.Index & "|" & change
            Dim style As ICellStyle = Nothing
            If Not Me._Styles.TryGetValue(key, style) Then
                style = Me.Book.CreateCellStyle()
                style.CloneStyleFrom(cell.CellStyle)
                modify(style)
                Me._Styles(key) = style
            End If
            cell.CellStyle = style
        End Sub

    End Class

    Public Class Sheets

        Private ReadOnly _Workbook As Workbook

        Friend Sub New(workbook As Workbook)
            Me._Workbook = workbook
        End Sub

        ''' <summary>A sheet by its number (1-based) or its name.</summary>
        Default Public ReadOnly Property Item(index As Object) As Object
            Get
                Dim sheet As ISheet = If(TypeOf index Is String, Me._Workbook.Book.GetSheet(CStr(index)), If(CInt(index) <= Me._Workbook.Book.NumberOfSheets, Me._Workbook.Book.GetSheetAt(CInt(index) - 1), Nothing))
                If sheet Is Nothing Then Throw New COMException("Feuille introuvable : " & index.ToString())
                Return New Worksheet(Me._Workbook, sheet)
            End Get
        End Property

    End Class

    Public Class Worksheet

        Friend Sub New(workbook As Workbook, sheet As ISheet)
            Me.Workbook = workbook
            Me.Sheet = sheet
        End Sub

        Friend ReadOnly Property Workbook As Workbook
        Friend ReadOnly Property Sheet As ISheet

        ''' <summary>
        ''' Write-only here, while Excel's Worksheet.Name can also be read.
        ''' </summary>
        Public WriteOnly Property Name As String
            Set(value As String)
                Me.Workbook.Book.SetSheetName(Me.Workbook.Book.GetSheetIndex(Me.Sheet), value)
            End Set
        End Property

        Public ReadOnly Property Cells(row As Integer, column As Integer) As Range
            Get
                Return New Range(Me, row, column, row, column)
            End Get
        End Property

        Public Function Range(cell1 As Range, cell2 As Range) As Range
            Return New Range(Me, cell1.Row1, cell1.Column1, cell2.Row1, cell2.Column1)
        End Function

        Public Sub [Select]()
            Me.Workbook.Book.SetActiveSheet(Me.Workbook.Book.GetSheetIndex(Me.Sheet))
            Me.Workbook.Application.ActiveSheet = Me
        End Sub

    End Class

    ''' <summary>Rectangle of cells, rows and columns 1-based (0 = every column).</summary>
    Public Class Range

        Private ReadOnly _Sheet As Worksheet

        Friend Sub New(sheet As Worksheet, row1 As Integer, column1 As Integer, row2 As Integer, column2 As Integer)
            Me._Sheet = sheet
            Me.Row1 = row1
            Me.Column1 = column1
            Me.Row2 = row2
            Me.Column2 = column2
            Me.Borders = New Borders(Me)
        End Sub

        Friend ReadOnly Property Row1 As Integer
        Friend ReadOnly Property Column1 As Integer
        Friend ReadOnly Property Row2 As Integer
        Friend ReadOnly Property Column2 As Integer
        Public ReadOnly Property Borders As Borders

        Friend Iterator Function GetCells() As IEnumerable(Of ICell)
            For r As Integer = Me.Row1 To Me.Row2
                Dim row As IRow = If(Me._Sheet.Sheet.GetRow(r - 1), Me._Sheet.Sheet.CreateRow(r - 1))
                For c As Integer = Me.Column1 To Me.Column2
                    Yield If(row.GetCell(c - 1), row.CreateCell(c - 1))
                Next
            Next
        End Function

        Friend Sub Restyle(cell As ICell, change As String, modify As Action(Of ICellStyle))
            Me._Sheet.Workbook.Restyle(cell, change, modify)
        End Sub

        ''' <summary>Value of every cell. A text starting with "'" is stored as text, without the "'".</summary>
        Public WriteOnly Property Value2 As Object
            Set(value As Object)
                For Each cell As ICell In Me.GetCells()
                    Select Case True
                        Case value Is Nothing
                            cell.SetBlank()
                        Case TypeOf value Is String
                            Dim s As String = CStr(value)
                            ' Any other text is stored as text too, while Excel turns a text that
                            ' reads as a number or a date into that value.
                            cell.SetCellValue(If(s.StartsWith("'"c), s.Substring(1), s))
                        Case TypeOf value Is DateOnly
                            cell.SetCellValue(CType(value, DateOnly).ToDateTime(TimeOnly.MinValue))
                        Case TypeOf value Is Date
                            cell.SetCellValue(CDate(value))
                        Case TypeOf value Is Boolean
                            cell.SetCellValue(CBool(value))
                        Case Else
                            cell.SetCellValue(Convert.ToDouble(value, Globalization.CultureInfo.InvariantCulture))
                    End Select
                Next
            End Set
        End Property

        Public WriteOnly Property NumberFormat As String
            Set(value As String)
                Dim format As Short = Me._Sheet.Workbook.Book.CreateDataFormat().GetFormat(value)
                For Each cell As ICell In Me.GetCells()
                    Me.Restyle(cell, "format" & format, Sub(st) st.DataFormat = format)
                Next
            End Set
        End Property

        ''' <summary>Widens each column of the range to its content.</summary>
        Public Sub AutoFit()
            Dim last As Integer = Me.Column2
            If last < 0 Then last = Enumerable.Range(0, Me._Sheet.Sheet.LastRowNum + 1).Select(Function(r) If(Me._Sheet.Sheet.GetRow(r)?.LastCellNum, 0)).DefaultIfEmpty(0).Max()
            For c As Integer = Math.Max(Me.Column1, 1) To last
                Me._Sheet.Sheet.AutoSizeColumn(c - 1)
            Next
        End Sub

    End Class

    Public Class Borders

        Private ReadOnly _Range As Range

        Friend Sub New(range As Range)
            Me._Range = range
        End Sub

        Default Public ReadOnly Property Item(index As XlBordersIndex) As Border
            Get
                Return New Border(Me._Range, index)
            End Get
        End Property

    End Class

    ''' <summary>One edge, or the inside lines, of a range.</summary>
    Public Class Border

        Private ReadOnly _Range As Range
        Private ReadOnly _Index As XlBordersIndex

        Friend Sub New(range As Range, index As XlBordersIndex)
            Me._Range = range
            Me._Index = index
        End Sub

        Public WriteOnly Property LineStyle As XlLineStyle
            Set(value As XlLineStyle)
                Dim trait As BorderStyle = If(value = XlLineStyle.xlContinuous, BorderStyle.Thin, BorderStyle.None)
                Dim r As Range = Me._Range
                For Each cell As ICell In r.GetCells()
                    Dim row As Integer = cell.RowIndex + 1, col As Integer = cell.ColumnIndex + 1
                    Dim change As String = Me._Index & "=" & trait
                    Select Case Me._Index
                        Case XlBordersIndex.xlEdgeLeft
                            If col = r.Column1 Then r.Restyle(cell, change, Sub(st) st.BorderLeft = trait)
                        Case XlBordersIndex.xlEdgeRight
                            If col = r.Column2 Then r.Restyle(cell, change, Sub(st) st.BorderRight = trait)
                        Case XlBordersIndex.xlEdgeTop
                            If row = r.Row1 Then r.Restyle(cell, change, Sub(st) st.BorderTop = trait)
                        Case XlBordersIndex.xlEdgeBottom
                            If row = r.Row2 Then r.Restyle(cell, change, Sub(st) st.BorderBottom = trait)
                        Case XlBordersIndex.xlInsideHorizontal
                            If row < r.Row2 Then r.Restyle(cell, change, Sub(st) st.BorderBottom = trait)
                        Case XlBordersIndex.xlInsideVertical
                            If col < r.Column2 Then r.Restyle(cell, change, Sub(st) st.BorderRight = trait)
                    End Select
                Next
            End Set
        End Property

    End Class

End Namespace
