' Stand-in for Microsoft Excel's automation interface (Microsoft.Office.Interop.Excel). Excel is a
' program this machine does not have. The stand-in has only the members that ExcelWork.vb calls,
' and hands the real work (opening, changing and saving .xlsx files) on to the NuGet package
' ClosedXML 0.95.4. No Excel process or window exists. Application, Workbooks and the rest are
' plain .NET objects, so Marshal.ReleaseComObject refuses them.
'
' Ranges are held as (sheet, first row, first column, last row, last column), 1-based, on a sheet of
' 1048576 rows x 16384 columns, together with how a single index counts (cells, rows or columns).
' The default member Item returns Object, so the calls on its result are late-bound:
'   - Item(n) on a cell range: cell n counted along the rows of the range.
'   - Item(n) on .Rows / .Columns: the n-th row / column of the range. It may lie beyond the range,
'     as in Excel: A1.Rows(3) is A3.
'   - Item(r, c): the cell r, c counted from the range's top-left.
' Value of an empty cell is Nothing, which compares equal to 0. Text of an empty cell is "".
' Text of a number is ClosedXML's formatted string (General format: 1000 -> "1000").
' End(xlUp) follows Excel's rule within the column: from inside a filled block it goes to the block's
' top, otherwise to the next filled cell above, or to row 1.
' Behaviour that differs from Excel: SaveAs overwrites without asking, even with DisplayAlerts on;
' Save of a workbook that was never saved raises an error; Merge keeps every value.
Imports System.Collections
Imports System.Collections.Generic
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlUp = -4162
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum Constants
        xlCenter = -4108
        xlRight = -4152
    End Enum

    Public Class Application
        Private ReadOnly mWorkbooks As New Workbooks()

        Public Property DisplayAlerts As Boolean = True

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return mWorkbooks
            End Get
        End Property

        ''' <summary>Closes every open workbook without saving.</summary>
        Public Sub Quit()
            mWorkbooks.CloseAll()
        End Sub
    End Class

    Public Class Workbooks
        Private ReadOnly mOpen As New List(Of Workbook)

        Public Function Open(Filename As String) As Workbook
            Dim wb As New Workbook(Me, New XLWorkbook(Filename), Filename)
            mOpen.Add(wb)
            Return wb
        End Function

        ''' <summary>A new workbook with one sheet, "Sheet1", which is active.</summary>
        Public Function Add() As Workbook
            Dim book As New XLWorkbook()
            Dim ws = book.Worksheets.Add("Sheet1")
            ws.TabActive = True
            ws.TabSelected = True
            Dim wb As New Workbook(Me, book, Nothing)
            mOpen.Add(wb)
            Return wb
        End Function

        Friend Sub Closed(wb As Workbook)
            mOpen.Remove(wb)
        End Sub

        Friend Sub CloseAll()
            For Each wb As Workbook In mOpen.ToArray()
                wb.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly mOwner As Workbooks
        Private ReadOnly mBook As XLWorkbook
        Private mPath As String
        Private mClosed As Boolean

        Friend Sub New(owner As Workbooks, book As XLWorkbook, path As String)
            mOwner = owner
            mBook = book
            mPath = path
        End Sub

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(mBook)
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(mBook)
            End Get
        End Property

        ''' <summary>No window here, so there is nothing to bring forward.</summary>
        Public Sub Activate()
        End Sub

        Public Sub Save()
            If mPath Is Nothing Then
                Throw New InvalidOperationException("This workbook has no file yet; use SaveAs.")
            End If
            mBook.Save()
        End Sub

        Public Sub SaveAs(Filename As String)
            mBook.SaveAs(Filename)
            mPath = Filename
        End Sub

        Public Sub Close(SaveChanges As Boolean)
            If mClosed Then Return
            If SaveChanges Then Save()
            mClosed = True
            mBook.Dispose()
            mOwner.Closed(Me)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly mBook As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            mBook = book
        End Sub

        ''' <summary>A worksheet by name or by 1-based position.</summary>
        Public Function Item(Index As Object) As Object
            If TypeOf Index Is String Then
                Return New Worksheet(mBook.Worksheet(CStr(Index)))
            End If
            Return New Worksheet(mBook.Worksheet(CInt(Index)))
        End Function

        ''' <summary>
        ''' As Excel does: a new sheet "SheetN" goes in front of the active sheet and becomes active.
        ''' </summary>
        Public Function Add() As Object
            Dim active As IXLWorksheet = Nothing
            For Each ws As IXLWorksheet In mBook.Worksheets
                If ws.TabActive Then active = ws : Exit For
            Next
            If active Is Nothing AndAlso mBook.Worksheets.Count > 0 Then active = mBook.Worksheet(1)
            Dim n As Integer = 1
            Dim dummy As IXLWorksheet = Nothing
            While mBook.Worksheets.TryGetWorksheet("Sheet" & n, dummy)
                n += 1
            End While
            Dim position As Integer = If(active Is Nothing, 1, active.Position)
            Dim added = mBook.Worksheets.Add("Sheet" & n, position)
            For Each ws As IXLWorksheet In mBook.Worksheets
                ws.TabActive = False
                ws.TabSelected = False
            Next
            added.TabActive = True
            added.TabSelected = True
            Return New Worksheet(added)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Worksheet)
            For Each ws As IXLWorksheet In mBook.Worksheets
                list.Add(New Worksheet(ws))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly mSheet As IXLWorksheet

        Friend Sub New(sheet As IXLWorksheet)
            mSheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return mSheet.Name
            End Get
            Set(value As String)
                mSheet.Name = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(mSheet, 1, 1, Range.MaxRow, Range.MaxColumn, Range.Counting.Cells)
            End Get
        End Property
    End Class

    Public Class Range
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxColumn As Integer = 16384

        Friend Enum Counting
            Cells
            Rows
            Columns
        End Enum

        Private ReadOnly mSheet As IXLWorksheet
        Private ReadOnly mRow1, mCol1, mRow2, mCol2 As Integer
        Private ReadOnly mCounting As Counting

        Friend Sub New(sheet As IXLWorksheet, row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer, counting As Counting)
            If row1 < 1 OrElse col1 < 1 OrElse row2 > MaxRow OrElse col2 > MaxColumn OrElse row1 > row2 OrElse col1 > col2 Then
                Throw New ArgumentOutOfRangeException("range", "Range outside the sheet: R" & row1 & "C" & col1 & ":R" & row2 & "C" & col2)
            End If
            mSheet = sheet
            mRow1 = row1 : mCol1 = col1 : mRow2 = row2 : mCol2 = col2
            mCounting = counting
        End Sub

        Private Function Cell(row As Integer, col As Integer) As Range
            Return New Range(mSheet, row, col, row, col, Counting.Cells)
        End Function

        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim i As Integer = CInt(RowIndex)
                If ColumnIndex IsNot Nothing Then
                    Return Cell(mRow1 + i - 1, mCol1 + CInt(ColumnIndex) - 1)
                End If
                Select Case mCounting
                    Case Counting.Rows
                        Return New Range(mSheet, mRow1 + i - 1, mCol1, mRow1 + i - 1, mCol2, Counting.Cells)
                    Case Counting.Columns
                        Return New Range(mSheet, mRow1, mCol1 + i - 1, mRow2, mCol1 + i - 1, Counting.Cells)
                    Case Else
                        Dim width As Integer = mCol2 - mCol1 + 1
                        Return Cell(mRow1 + (i - 1) \ width, mCol1 + (i - 1) Mod width)
                End Select
            End Get
            Set(value As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(mSheet, mRow1, mCol1, mRow2, mCol2, Counting.Cells)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(mSheet, mRow1, mCol1, mRow2, mCol2, Counting.Rows)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(mSheet, mRow1, mCol1, mRow2, mCol2, Counting.Columns)
            End Get
        End Property

        ''' <summary>Rows for .Rows, columns for .Columns, cells otherwise.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Select Case mCounting
                    Case Counting.Rows
                        Return mRow2 - mRow1 + 1
                    Case Counting.Columns
                        Return mCol2 - mCol1 + 1
                    Case Else
                        Return CInt(CLng(mRow2 - mRow1 + 1) * (mCol2 - mCol1 + 1))
                End Select
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return mRow1
            End Get
        End Property

        ''' <summary>The smallest range holding both ranges.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Cell2 As Object) As Range
            Get
                Dim a = DirectCast(Cell1, Range), b = DirectCast(Cell2, Range)
                Return New Range(mSheet, Math.Min(a.mRow1, b.mRow1), Math.Min(a.mCol1, b.mCol1),
                                 Math.Max(a.mRow2, b.mRow2), Math.Max(a.mCol2, b.mCol2), Counting.Cells)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(mSheet, mRow1, 1, mRow2, MaxColumn, Counting.Rows)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(mSheet, 1, mCol1, MaxRow, mCol2, Counting.Columns)
            End Get
        End Property

        ''' <summary>Whole rows or whole columns are removed; otherwise the cells below move up.</summary>
        Public Sub Delete()
            If mCol1 = 1 AndAlso mCol2 = MaxColumn Then
                mSheet.Rows(mRow1, mRow2).Delete()
            ElseIf mRow1 = 1 AndAlso mRow2 = MaxRow Then
                mSheet.Columns(mCol1, mCol2).Delete()
            Else
                XL().Delete(XLShiftDeletedCells.ShiftCellsUp)
            End If
        End Sub

        Public WriteOnly Property ColumnWidth As Object
            Set(value As Object)
                For c As Integer = mCol1 To mCol2
                    mSheet.Column(c).Width = CDbl(value)
                Next
            End Set
        End Property

        Public WriteOnly Property RowHeight As Object
            Set(value As Object)
                For r As Integer = mRow1 To mRow2
                    mSheet.Row(r).Height = CDbl(value)
                Next
            End Set
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(XL())
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(XL())
            End Get
        End Property

        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                Dim a As XLAlignmentHorizontalValues
                Select Case CInt(value)
                    Case Constants.xlCenter : a = XLAlignmentHorizontalValues.Center
                    Case Constants.xlRight : a = XLAlignmentHorizontalValues.Right
                    Case Else : Throw New NotSupportedException("HorizontalAlignment " & CInt(value))
                End Select
                XL().Style.Alignment.Horizontal = a
            End Set
        End Property

        Public WriteOnly Property VerticalAlignment As Object
            Set(value As Object)
                Select Case CInt(value)
                    Case Constants.xlCenter : XL().Style.Alignment.Vertical = XLAlignmentVerticalValues.Center
                    Case Else : Throw New NotSupportedException("VerticalAlignment " & CInt(value))
                End Select
            End Set
        End Property

        Public WriteOnly Property ShrinkToFit As Object
            Set(value As Object)
                XL().Style.Alignment.ShrinkToFit = CBool(value)
            End Set
        End Property

        Public Sub Merge()
            XL().Merge()
        End Sub

        ''' <summary>
        ''' Get: the value of a single cell (Nothing when empty, Double for numbers, String for text).
        ''' Set: every cell of the range takes the value ("" or Nothing empties the cells).
        ''' </summary>
        Public Property Value As Object
            Get
                If mRow1 <> mRow2 OrElse mCol1 <> mCol2 Then
                    Throw New NotSupportedException("Value of a range of more than one cell")
                End If
                Dim c = mSheet.Cell(mRow1, mCol1)
                If IsEmptyCell(c) Then Return Nothing
                Return c.Value
            End Get
            Set(value As Object)
                If value Is Nothing Then value = ""
                For r As Integer = mRow1 To mRow2
                    For c As Integer = mCol1 To mCol2
                        mSheet.Cell(r, c).Value = value
                    Next
                Next
            End Set
        End Property

        ''' <summary>The shown text of a single cell; "" when empty.</summary>
        Public ReadOnly Property Text As Object
            Get
                If mRow1 <> mRow2 OrElse mCol1 <> mCol2 Then
                    Throw New NotSupportedException("Text of a range of more than one cell")
                End If
                Dim c = mSheet.Cell(mRow1, mCol1)
                If IsEmptyCell(c) Then Return ""
                Return c.GetFormattedString()
            End Get
        End Property

        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                If Direction <> XlDirection.xlUp Then Throw New NotSupportedException("End " & Direction)
                Dim filled As New HashSet(Of Integer)
                For Each c As IXLCell In mSheet.Column(mCol1).CellsUsed()
                    If Not IsEmptyCell(c) Then filled.Add(c.Address.RowNumber)
                Next
                Dim r As Integer = mRow1
                If r = 1 Then Return Cell(1, mCol1)
                If filled.Contains(r) AndAlso filled.Contains(r - 1) Then
                    While r > 1 AndAlso filled.Contains(r - 1)
                        r -= 1
                    End While
                    Return Cell(r, mCol1)
                End If
                Dim above As Integer = 1
                For Each f As Integer In filled
                    If f < r AndAlso f > above Then above = f
                Next
                Return Cell(above, mCol1)
            End Get
        End Property

        Private Function XL() As IXLRange
            Return mSheet.Range(mRow1, mCol1, mRow2, mCol2)
        End Function

        Private Shared Function IsEmptyCell(c As IXLCell) As Boolean
            If c.HasFormula Then Return False
            Dim v = c.Value
            Return v Is Nothing OrElse (TypeOf v Is String AndAlso CStr(v).Length = 0)
        End Function
    End Class

    Public Class Borders
        Private ReadOnly mRange As IXLRange

        Friend Sub New(range As IXLRange)
            mRange = range
        End Sub

        ''' <summary>xlContinuous draws thin lines on every edge and inside line of the range.</summary>
        Public WriteOnly Property LineStyle As Object
            Set(value As Object)
                If CInt(value) <> XlLineStyle.xlContinuous Then Throw New NotSupportedException("LineStyle " & CInt(value))
                mRange.Style.Border.OutsideBorder = XLBorderStyleValues.Thin
                mRange.Style.Border.InsideBorder = XLBorderStyleValues.Thin
            End Set
        End Property
    End Class

    Public Class Font
        Private ReadOnly mRange As IXLRange

        Friend Sub New(range As IXLRange)
            mRange = range
        End Sub

        ''' <summary>An RGB number as VB's RGB gives it: red in the low byte, blue in the third.</summary>
        Public WriteOnly Property Color As Object
            Set(value As Object)
                Dim v As Integer = CInt(value)
                mRange.Style.Font.FontColor = XLColor.FromArgb(v And &HFF, (v >> 8) And &HFF, (v >> 16) And &HFF)
            End Set
        End Property
    End Class

End Namespace
