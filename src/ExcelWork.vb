' Moves boundary-line data between shared arrays and an Excel worksheet named 敷地境界（詳細）, driving
' Excel through COM interop. NewExcelOpen rewrites that sheet inside the workbook at sPath, adding
' it if absent, and saves in place. NewExcelNew builds the same layout in a fresh workbook and
' saves it wherever the user picks. NewExcelRead loads the sheet at sPath back into iLine,
' iBorder, stRoadType, stVolPnt and related arrays. The writers lay out three header rows and then
' one row per element from row 4, and the reader reads the same columns, so the column order in
' all three methods must change together. Each method starts its own Excel instance and releases
' the COM objects it took before quitting; on an exception Excel is closed and the error rethrown.
Imports Microsoft.Office.Interop
Public Class ExcelWork

    ''' <summary>
    ''' Full path of the workbook that NewExcelOpen overwrites and NewExcelRead loads; it must be
    ''' set before either is called, while NewExcelNew does not use it.
    ''' </summary>
    Property sPath As String
    ''' <summary>
    ''' Writes the shared arrays into the 敷地境界（詳細） sheet of the existing workbook at sPath, clearing
    ''' and reformatting that sheet if it exists or adding it otherwise, then saves over the file.
    ''' KeyRead here is a local flag: 3 means the sheet was found and rewritten in the loop, and any
    ''' other value sends control to the add-a-sheet branch.
    ''' </summary>
    Sub NewExcelOpen()
        Dim oApp As Global.Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBooks As Global.Microsoft.Office.Interop.Excel.Workbooks = Nothing
        Dim oBook As Global.Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheets As Global.Microsoft.Office.Interop.Excel.Sheets = Nothing
        Dim oSheet As Global.Microsoft.Office.Interop.Excel.Worksheet
        Dim oRng As Global.Microsoft.Office.Interop.Excel.Range = Nothing
        Dim nRow As Integer
        Dim iBottomSrow As Integer
        Dim KeyRead As Integer
        Try
            oApp = New Global.Microsoft.Office.Interop.Excel.Application
            oApp.DisplayAlerts = True
            oBooks = oApp.Workbooks
            oBook = oBooks.Open(sPath)
            oSheets = oBook.Sheets

            ' Number of data rows to format is the element count of iLine; for example, indices 0
            ' to 4 give 5, so data fills rows 4 to 8 under the three header rows. UBound raises an
            ' error if iLine has not been dimensioned, so the arrays must be filled before this
            ' runs.
            iBottomSrow = UBound(iLine) + 1

            'パスは参照設定で「コンポーネント」タブ内の「※Microsoft Excel * Object Library」　*部分：バージョン例（15.0など） 
            'にチェックを入れてください。

            '　Sheets.Cells(行,列)

            KeyRead = 0
            ' Scans every sheet for an exact name match; the matched sheet is fetched by name and
            ' rewritten in place.
            For Each sheet As Global.Microsoft.Office.Interop.Excel.Worksheet In oSheets
                If sheet.Name = "敷地境界（詳細）" Then
                    oSheet = oSheets.Item("敷地境界（詳細）")
                    oRng = oSheet.Cells
                    'Cellsコレクション
                    With oRng
                        'nRowに最終行の値が入る
                        nRow = .Cells(.Cells.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                        ' nRow is the last used row of column A, found by End(xlUp) from the
                        ' bottom row, and is 1 on an empty column. Each pass deletes rows 1 to 3,
                        ' because .Cells(1).Rows(3) is A3, and shifts the rest up; with nRow = 10
                        ' the loop runs 11 times and removes 33 rows, clearing the old table
                        ' before it is rebuilt.
                        For k As Integer = 0 To nRow
                            .Range(.Cells.Rows(1), .Cells(1).Rows(3)).EntireRow.Delete()
                        Next
                        ' Blanks A1 through column T down to row nRow, measured before the
                        ' deletions, as a second clearing pass over whatever the shift-up brought
                        ' to the top.
                        .Range(.Cells(1, 1), .Cells(nRow, 20)).Value = ""

                        'Cellsコレクションを指定し列を取得
                        .Range(.Cells.Columns(1), .Cells(1).Columns(1)).EntireColumn.ColumnWidth = 3.88
                        ' .Cells(n) with one argument counts across row 1, so .Cells(5) is E1 and
                        ' this range spans columns B to E. The lines for F, G to J and K follow
                        ' the same pattern, giving narrow columns A, F and K and wide coordinate
                        ' columns.
                        .Range(.Cells.Columns(2), .Cells(5).Columns(1)).EntireColumn.ColumnWidth = 13
                        .Range(.Cells.Columns(6), .Cells(6).Columns(1)).EntireColumn.ColumnWidth = 3.88
                        .Range(.Cells.Columns(7), .Cells(10).Columns(1)).EntireColumn.ColumnWidth = 13
                        .Range(.Cells.Columns(11), .Cells(11).Columns(1)).EntireColumn.ColumnWidth = 3.88

                        ' Height, borders, alignment and shrink-to-fit cover only rows 1 to 3 +
                        ' iBottomSrow and columns A to K, that is, the header plus one row per
                        ' iLine element.
                        .Range(.Cells.Rows(1), .Cells.Rows(3 + iBottomSrow)).EntireRow.RowHeight = 18.75


                        .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous '全ての罫線 

                        .Range(.Cells(1, 1), .Cells(3, 11)).HorizontalAlignment = Excel.Constants.xlCenter '横位置：中央揃え
                        .Range(.Cells(4, 1), .Cells(3 + iBottomSrow, 11)).HorizontalAlignment = Excel.Constants.xlRight '横位置：右揃え
                        .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).VerticalAlignment = Excel.Constants.xlCenter '縦位置：中央揃え
                        .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).ShrinkToFit = True

                        ' Column L, which receives iBrdLapNum below, gets light gray text over
                        ' rows 1 to 103; it lies outside the bordered A:K block.
                        .Range(.Cells(1, 12), .Cells(103, 12)).Font.Color = RGB(225, 225, 225)

                        '結合
                        '1～3行
                        .Range(.Cells(1, 1), .Cells(3, 1)).Merge()
                        ' Header merges: A1:A3, F1:F3 and K1:K3 span all three header rows, and
                        ' B1:E1 and G1:J1 are group titles. Row 2 pairs B:C, D:E, G:H and I:J for
                        ' start and end points, leaving row 3 for the single X and Y labels.
                        .Range(.Cells(1, 2), .Cells(1, 5)).Merge()
                        .Range(.Cells(1, 7), .Cells(1, 10)).Merge()

                        .Range(.Cells(2, 2), .Cells(2, 3)).Merge()
                        .Range(.Cells(2, 4), .Cells(2, 5)).Merge()
                        .Range(.Cells(2, 7), .Cells(2, 8)).Merge()
                        .Range(.Cells(2, 9), .Cells(2, 10)).Merge()

                        .Range(.Cells(1, 6), .Cells(3, 6)).Merge()
                        .Range(.Cells(1, 11), .Cells(3, 11)).Merge()

                        '文字

                        .Range(.Cells(1, 1), .Cells(3, 1)).Value = "No."
                        .Range(.Cells(1, 2), .Cells(1, 5)).Value = "敷地境界線"
                        ' Writes the title into all of G1:J3; the lines below then overwrite rows
                        ' 2 and 3 of that block with 始点/終点 and X座標/Y座標, so this must stay ahead of
                        ' them.
                        .Range(.Cells(1, 7), .Cells(3, 10)).Value = "反対側道路"
                        .Range(.Cells(2, 2), .Cells(2, 3)).Value = "始点"
                        .Range(.Cells(2, 4), .Cells(2, 5)).Value = "終点"
                        .Range(.Cells(2, 7), .Cells(2, 8)).Value = "始点"
                        .Range(.Cells(2, 9), .Cells(2, 10)).Value = "終点"
                        .Range(.Cells(3, 2), .Cells(3, 2)).Value = "X座標"
                        .Range(.Cells(3, 3), .Cells(3, 3)).Value = "Y座標"
                        .Range(.Cells(3, 4), .Cells(3, 4)).Value = "X座標"
                        .Range(.Cells(3, 5), .Cells(3, 5)).Value = "Y座標"
                        .Range(.Cells(3, 7), .Cells(3, 7)).Value = "X座標"
                        .Range(.Cells(3, 8), .Cells(3, 8)).Value = "Y座標"
                        .Range(.Cells(3, 9), .Cells(3, 9)).Value = "X座標"
                        .Range(.Cells(3, 10), .Cells(3, 10)).Value = "Y座標"
                        .Range(.Cells(1, 6), .Cells(3, 6)).Value = "隅切"
                        .Range(.Cells(1, 11), .Cells(3, 11)).Value = "No."

                        '数値

                        For iCntZ As Integer = 0 To iBottomSrow - 1

                            ' Row 4 + i holds element i: a 1-based number in A, start X/Y in B:C
                            ' and end X/Y in D:E from iLine. NewExcelRead skips rows whose A value
                            ' equals 0, and the 1-based numbering keeps every written row nonzero.
                            .Cells(4 + iCntZ, 1) = iCntZ + 1
                            .Cells(4 + iCntZ, 2) = iLine(iCntZ).stPoint.ptX
                            .Cells(4 + iCntZ, 3) = iLine(iCntZ).stPoint.ptY
                            .Cells(4 + iCntZ, 4) = iLine(iCntZ).enPoint.ptX
                            .Cells(4 + iCntZ, 5) = iLine(iCntZ).enPoint.ptY
                            ' Only TAPER leaves the 〇 mark in F; PROPER and ROAD leave F empty. On
                            ' reading, an empty F becomes PROPER, and ROAD is rebuilt from column
                            ' K of the road rows.
                            If iBorder(iCntZ) = BorderType.TAPER Then
                                .Cells(4 + iCntZ, 6) = "〇"
                            End If
                        Next
                        ' Road rows also start at row 4, beside the iLine rows, and their count
                        ' comes from stRoadType's own upper bound rather than from iBottomSrow; an
                        ' empty array, with upper bound -1, writes nothing.
                        For iCntZ As Integer = 0 To UBound(stRoadType)

                            ' G:J take the start and end points and K takes iBrdNum, which
                            ' NewExcelRead uses as an index into iBorder to set ROAD; L takes
                            ' iBrdLapNum.
                            .Cells(4 + iCntZ, 7) = stRoadType(iCntZ).StPoint.ptX
                            .Cells(4 + iCntZ, 8) = stRoadType(iCntZ).StPoint.ptY
                            .Cells(4 + iCntZ, 9) = stRoadType(iCntZ).EnPoint.ptX
                            .Cells(4 + iCntZ, 10) = stRoadType(iCntZ).EnPoint.ptY
                            .Cells(4 + iCntZ, 11) = stRoadType(iCntZ).iBrdNum
                            .Cells(4 + iCntZ, 12) = stRoadType(iCntZ).iBrdLapNum
                        Next
                    End With

                    ' Marks the sheet as found, so the add-a-sheet branch below is skipped.
                    KeyRead = 3

                End If
            Next


            ' Reached when no sheet had the name; a new sheet is added and given the same layout
            ' and data as in the loop above.
            If KeyRead <> 3 Then

                oSheet = oSheets.Add()
                oSheet.Name = "敷地境界（詳細）" 'シート名変更

                ' Gives the same value as before the loop, since iLine does not change in between.
                iBottomSrow = UBound(iLine) + 1

                'Cells(行,列)で指定する場合
                oRng = oSheet.Cells
                'Cellsコレクション
                With oRng
                    'nRowに最終行の値が入る
                    nRow = .Cells(.Cells.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                    ' Column A of a freshly added sheet is empty, so nRow is 1 and this loop
                    ' deletes rows 1 to 3 twice on blank rows. The rest of this block repeats the
                    ' formatting, headers and data writing of the found-sheet branch, and both
                    ' must be kept in step.
                    For k As Integer = 0 To nRow
                        .Range(.Cells.Rows(1), .Cells(1).Rows(3)).EntireRow.Delete()
                    Next
                    'Cellsコレクション1～nRowの削除
                    .Range(.Cells(1, 1), .Cells(nRow, 20)).Value = ""

                    'Cellsコレクションを指定し列を取得
                    .Range(.Cells.Columns(1), .Cells(1).Columns(1)).EntireColumn.ColumnWidth = 3.88
                    .Range(.Cells.Columns(2), .Cells(5).Columns(1)).EntireColumn.ColumnWidth = 13
                    .Range(.Cells.Columns(6), .Cells(6).Columns(1)).EntireColumn.ColumnWidth = 3.88
                    .Range(.Cells.Columns(7), .Cells(10).Columns(1)).EntireColumn.ColumnWidth = 13
                    .Range(.Cells.Columns(11), .Cells(11).Columns(1)).EntireColumn.ColumnWidth = 3.88

                    .Range(.Cells.Rows(1), .Cells.Rows(3 + iBottomSrow)).EntireRow.RowHeight = 18.75


                    .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous '全ての罫線

                    .Range(.Cells(1, 1), .Cells(3, 11)).HorizontalAlignment = Excel.Constants.xlCenter '横位置：中央揃え
                    .Range(.Cells(4, 1), .Cells(3 + iBottomSrow, 11)).HorizontalAlignment = Excel.Constants.xlRight '横位置：右揃え
                    .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).VerticalAlignment = Excel.Constants.xlCenter '縦位置：中央揃え
                    .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).ShrinkToFit = True

                    .Range(.Cells(1, 12), .Cells(103, 12)).Font.Color = RGB(225, 225, 225)

                    '結合
                    '1～3行
                    .Range(.Cells(1, 1), .Cells(3, 1)).Merge()
                    .Range(.Cells(1, 2), .Cells(1, 5)).Merge()
                    .Range(.Cells(1, 7), .Cells(1, 10)).Merge()

                    .Range(.Cells(2, 2), .Cells(2, 3)).Merge()
                    .Range(.Cells(2, 4), .Cells(2, 5)).Merge()
                    .Range(.Cells(2, 7), .Cells(2, 8)).Merge()
                    .Range(.Cells(2, 9), .Cells(2, 10)).Merge()

                    .Range(.Cells(1, 6), .Cells(3, 6)).Merge()
                    .Range(.Cells(1, 11), .Cells(3, 11)).Merge()

                    '文字

                    .Range(.Cells(1, 1), .Cells(3, 1)).Value = "No."
                    .Range(.Cells(1, 2), .Cells(1, 5)).Value = "敷地境界線"
                    .Range(.Cells(1, 7), .Cells(3, 10)).Value = "反対側道路"
                    .Range(.Cells(2, 2), .Cells(2, 3)).Value = "始点"
                    .Range(.Cells(2, 4), .Cells(2, 5)).Value = "終点"
                    .Range(.Cells(2, 7), .Cells(2, 8)).Value = "始点"
                    .Range(.Cells(2, 9), .Cells(2, 10)).Value = "終点"
                    .Range(.Cells(3, 2), .Cells(3, 2)).Value = "X座標"
                    .Range(.Cells(3, 3), .Cells(3, 3)).Value = "Y座標"
                    .Range(.Cells(3, 4), .Cells(3, 4)).Value = "X座標"
                    .Range(.Cells(3, 5), .Cells(3, 5)).Value = "Y座標"
                    .Range(.Cells(3, 7), .Cells(3, 7)).Value = "X座標"
                    .Range(.Cells(3, 8), .Cells(3, 8)).Value = "Y座標"
                    .Range(.Cells(3, 9), .Cells(3, 9)).Value = "X座標"
                    .Range(.Cells(3, 10), .Cells(3, 10)).Value = "Y座標"
                    .Range(.Cells(1, 6), .Cells(3, 6)).Value = "隅切"
                    .Range(.Cells(1, 11), .Cells(3, 11)).Value = "No."

                    '数値

                    For iCntZ As Integer = 0 To iBottomSrow - 1

                        .Cells(4 + iCntZ, 1) = iCntZ + 1
                        .Cells(4 + iCntZ, 2) = iLine(iCntZ).stPoint.ptX
                        .Cells(4 + iCntZ, 3) = iLine(iCntZ).stPoint.ptY
                        .Cells(4 + iCntZ, 4) = iLine(iCntZ).enPoint.ptX
                        .Cells(4 + iCntZ, 5) = iLine(iCntZ).enPoint.ptY
                        If iBorder(iCntZ) = BorderType.TAPER Then
                            .Cells(4 + iCntZ, 6) = "〇"
                        End If
                    Next
                    For iCntZ As Integer = 0 To UBound(stRoadType)

                        .Cells(4 + iCntZ, 7) = stRoadType(iCntZ).StPoint.ptX
                        .Cells(4 + iCntZ, 8) = stRoadType(iCntZ).StPoint.ptY
                        .Cells(4 + iCntZ, 9) = stRoadType(iCntZ).EnPoint.ptX
                        .Cells(4 + iCntZ, 10) = stRoadType(iCntZ).EnPoint.ptY
                        .Cells(4 + iCntZ, 11) = stRoadType(iCntZ).iBrdNum
                        .Cells(4 + iCntZ, 12) = stRoadType(iCntZ).iBrdLapNum
                    Next
                End With


            End If

            ' Saves over the file at sPath before any COM object is released.
            oBook.Save()
            MessageBox.Show("書き出しが完了しました。", "確認")

            ' Both branches release in the same order: range, sheet and Sheets first, then
            ' Close(False) on the already saved book, then the book and Workbooks, and the
            ' application last, after Quit.
            If KeyRead = 3 Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRng)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheets)
                oBook.Close(False)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBook)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBooks)
                oApp.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
            Else
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRng)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheets)
                oBook.Close(False)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBook)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oBooks)
                oApp.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)
            End If
        Catch ex As Exception

            ' Closes the workbook and quits Excel, so that no hidden Excel is left running, and
            ' rethrows with the original stack trace.
            If oBook IsNot Nothing Then oBook.Close(False)
            If oApp IsNot Nothing Then oApp.Quit()
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Builds the same sheet layout and data as NewExcelOpen in a new workbook, then asks the user
    ''' where to save it through Form4's SaveFileDialog1; sPath is not used.
    ''' </summary>
    Sub NewExcelNew()
        Dim oApp As Global.Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBooks As Global.Microsoft.Office.Interop.Excel.Workbooks = Nothing
        Dim oBook As Global.Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheets As Global.Microsoft.Office.Interop.Excel.Sheets = Nothing
        Dim oSheet As Global.Microsoft.Office.Interop.Excel.Worksheet
        Dim oRng As Global.Microsoft.Office.Interop.Excel.Range = Nothing
        Dim nRow As Integer
        Dim iBottomSrow As Integer
        Try
            oApp = New Global.Microsoft.Office.Interop.Excel.Application
            oApp.DisplayAlerts = True
            oBooks = oApp.Workbooks
            ' Workbooks.Add creates a book with Excel's default sheets; one more sheet is added
            ' below and renamed, so the book ends up with the default sheets plus 敷地境界（詳細）.
            oBook = oBooks.Add

            oBook.Activate()

            oSheets = oBook.Sheets
            oSheet = oSheets.Add()
            oSheet.Name = "敷地境界（詳細）" 'シート名変更


            ' As in NewExcelOpen, the element count of iLine sets how many data rows are
            ' formatted, and iLine must be dimensioned first.
            iBottomSrow = UBound(iLine) + 1

            'Cells(行,列)で指定する場合
            oRng = oSheet.Cells
            'Cellsコレクション
            With oRng
                'nRowに最終行の値が入る
                nRow = .Cells(.Cells.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row
                ' On this new sheet nRow is 1, so the loop only deletes empty rows twice; the
                ' formatting, headers and data below mirror NewExcelOpen column for column.
                For k As Integer = 0 To nRow
                    .Range(.Cells.Rows(1), .Cells(1).Rows(3)).EntireRow.Delete()
                Next
                'Cellsコレクション1～nRowの削除
                .Range(.Cells(1, 1), .Cells(nRow, 20)).Value = ""

                'Cellsコレクションを指定し列を取得
                .Range(.Cells.Columns(1), .Cells(1).Columns(1)).EntireColumn.ColumnWidth = 3.88
                .Range(.Cells.Columns(2), .Cells(5).Columns(1)).EntireColumn.ColumnWidth = 13
                .Range(.Cells.Columns(6), .Cells(6).Columns(1)).EntireColumn.ColumnWidth = 3.88
                .Range(.Cells.Columns(7), .Cells(10).Columns(1)).EntireColumn.ColumnWidth = 13
                .Range(.Cells.Columns(11), .Cells(11).Columns(1)).EntireColumn.ColumnWidth = 3.88

                .Range(.Cells.Rows(1), .Cells.Rows(3 + iBottomSrow)).EntireRow.RowHeight = 18.75


                .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).Borders.LineStyle = Excel.XlLineStyle.xlContinuous '全ての罫線 

                .Range(.Cells(1, 1), .Cells(3, 11)).HorizontalAlignment = Excel.Constants.xlCenter '横位置：中央揃え
                .Range(.Cells(4, 1), .Cells(3 + iBottomSrow, 11)).HorizontalAlignment = Excel.Constants.xlRight '横位置：右揃え
                .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).VerticalAlignment = Excel.Constants.xlCenter '縦位置：中央揃え
                .Range(.Cells(1, 1), .Cells(3 + iBottomSrow, 11)).ShrinkToFit = True

                .Range(.Cells(1, 12), .Cells(103, 12)).Font.Color = RGB(225, 225, 225)


                '結合
                '1～3行
                .Range(.Cells(1, 1), .Cells(3, 1)).Merge()
                .Range(.Cells(1, 2), .Cells(1, 5)).Merge()
                .Range(.Cells(1, 7), .Cells(1, 10)).Merge()

                .Range(.Cells(2, 2), .Cells(2, 3)).Merge()
                .Range(.Cells(2, 4), .Cells(2, 5)).Merge()
                .Range(.Cells(2, 7), .Cells(2, 8)).Merge()
                .Range(.Cells(2, 9), .Cells(2, 10)).Merge()

                .Range(.Cells(1, 6), .Cells(3, 6)).Merge()
                .Range(.Cells(1, 11), .Cells(3, 11)).Merge()

                '文字

                .Range(.Cells(1, 1), .Cells(3, 1)).Value = "No."
                .Range(.Cells(1, 2), .Cells(1, 5)).Value = "敷地境界線"
                .Range(.Cells(1, 7), .Cells(3, 10)).Value = "反対側道路"
                .Range(.Cells(2, 2), .Cells(2, 3)).Value = "始点"
                .Range(.Cells(2, 4), .Cells(2, 5)).Value = "終点"
                .Range(.Cells(2, 7), .Cells(2, 8)).Value = "始点"
                .Range(.Cells(2, 9), .Cells(2, 10)).Value = "終点"
                .Range(.Cells(3, 2), .Cells(3, 2)).Value = "X座標"
                .Range(.Cells(3, 3), .Cells(3, 3)).Value = "Y座標"
                .Range(.Cells(3, 4), .Cells(3, 4)).Value = "X座標"
                .Range(.Cells(3, 5), .Cells(3, 5)).Value = "Y座標"
                .Range(.Cells(3, 7), .Cells(3, 7)).Value = "X座標"
                .Range(.Cells(3, 8), .Cells(3, 8)).Value = "Y座標"
                .Range(.Cells(3, 9), .Cells(3, 9)).Value = "X座標"
                .Range(.Cells(3, 10), .Cells(3, 10)).Value = "Y座標"
                .Range(.Cells(1, 6), .Cells(3, 6)).Value = "隅切"
                .Range(.Cells(1, 11), .Cells(3, 11)).Value = "No."

                '数値

                For iCntZ As Integer = 0 To iBottomSrow - 1

                    .Cells(4 + iCntZ, 1) = iCntZ + 1
                    .Cells(4 + iCntZ, 2) = iLine(iCntZ).stPoint.ptX
                    .Cells(4 + iCntZ, 3) = iLine(iCntZ).stPoint.ptY
                    .Cells(4 + iCntZ, 4) = iLine(iCntZ).enPoint.ptX
                    .Cells(4 + iCntZ, 5) = iLine(iCntZ).enPoint.ptY
                    If iBorder(iCntZ) = BorderType.TAPER Then
                        .Cells(4 + iCntZ, 6) = "〇"
                    End If
                Next
                For iCntZ As Integer = 0 To UBound(stRoadType)

                    .Cells(4 + iCntZ, 7) = stRoadType(iCntZ).StPoint.ptX
                    .Cells(4 + iCntZ, 8) = stRoadType(iCntZ).StPoint.ptY
                    .Cells(4 + iCntZ, 9) = stRoadType(iCntZ).EnPoint.ptX
                    .Cells(4 + iCntZ, 10) = stRoadType(iCntZ).EnPoint.ptY
                    .Cells(4 + iCntZ, 11) = stRoadType(iCntZ).iBrdNum
                    .Cells(4 + iCntZ, 12) = stRoadType(iCntZ).iBrdLapNum
                Next
            End With

            ' If the dialog is cancelled, SaveAs is skipped and the book is later closed with
            ' Close(False), so nothing is written to disk.
            If Form4.SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                oBook.SaveAs(Form4.SaveFileDialog1.FileName)
            End If

            ' The workbook is saved before the first release; the sheet and range are released before
            ' the workbook is closed.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oRng)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheets)
            oBook.Close(False)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oBook)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oBooks)
            oApp.Quit()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)

        Catch ex As Exception

            ' Closes the workbook and quits Excel, so that no hidden Excel is left running, and
            ' rethrows with the original stack trace.
            If oBook IsNot Nothing Then oBook.Close(False)
            If oApp IsNot Nothing Then oApp.Quit()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Loads the 敷地境界（詳細） sheet of the workbook at sPath into the shared arrays, reversing what the
    ''' two writers lay out. The arrays are sized for 101 rows, filled by row position, then trimmed
    ''' with ReDim Preserve to the counts found. If the sheet is missing, they stay at their default
    ''' elements and a warning is shown.
    ''' </summary>
    Sub NewExcelRead()
        Dim nRow, nRowD As Integer
        Dim oApp As Global.Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBooks As Global.Microsoft.Office.Interop.Excel.Workbooks = Nothing
        Dim oBook As Global.Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim oSheets As Global.Microsoft.Office.Interop.Excel.Sheets = Nothing
        Dim oSheet As Global.Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim oRng As Global.Microsoft.Office.Interop.Excel.Range = Nothing

        Dim iLineMax As Integer
        Dim iSheetKey As Integer
        Dim iBorderNum As Integer
        Dim nRowA As Integer
        Try
            '========================================================================================
            '初期設定(Excel取得)
            oApp = New Global.Microsoft.Office.Interop.Excel.Application
            oApp.DisplayAlerts = True
            oBooks = oApp.Workbooks
            ' The book is opened only to be read; this method never saves it.
            oBook = oApp.Workbooks.Open(sPath)
            oSheets = oBook.Sheets
            '参照マニュアル----------------------------------
            'https://docs.microsoft.com/ja-jp/dotnet/api/microsoft.office.interop.excel?view=excel-pia

            '=====敷地境界ポイント各地設定=====
            iLineMax = 100 + 1 'データ数
            ' iLineMax = 101 gives iLine, iBorder, dLoadWide and stRoadType indices 0 to 100, and
            ' stVolPnt 0 to 101, with one extra slot for the repeated first point. ReDim without
            ' Preserve discards earlier contents, so every call starts from default values.
            ReDim iLine(iLineMax - 1)  '境界線分
            ReDim stVolPnt(iLineMax)
            ReDim iBorder(iLineMax - 1) '境界線は道路かどうか
            ReDim dLoadWide(iLineMax - 1) '道路幅員
            ReDim stRoadType(iLineMax - 1)
            ' KeyRead stays 0 unless the sheet is found, in which case it is set to 1 after the
            ' loop. It is a different variable from the local KeyRead in NewExcelOpen.
            KeyRead = 0 'True:敷地境界線取得/False:反対側道路幅員取得
            iSheetKey = 0
            nRowA = 0

            ' iSheetKey becomes 2 on a name match, which later tells both the warning check and
            ' the release code that oSheet and oRng were assigned.
            For Each sheet As Global.Microsoft.Office.Interop.Excel.Worksheet In oBook.Worksheets
                If sheet.Name = "敷地境界（詳細）" Then
                    iSheetKey = 2
                    oSheet = oSheets.Item("敷地境界（詳細）")
                    oRng = oSheet.Cells
                    'Cellsコレクション
                    With oRng
                        nRow = 0
                        ' Scans rows 4 to 104 (p from 0 to 100) and skips rows whose A value
                        ' equals 0. A stored row goes to index p, not to nRow, so the trim below
                        ' keeps only indices 0 to nRow - 1, and the data rows need to be
                        ' contiguous from row 4.
                        For p As Integer = 0 To iLineMax - 1

                            'As Integerはバグらない

                            If .Cells(4 + p, 1).value <> 0 Then
                                iLine(p).stPoint.ptX = .Cells(4 + p, 2).value
                                iLine(p).stPoint.ptY = .Cells(4 + p, 3).value
                                iLine(p).enPoint.ptX = .Cells(4 + p, 4).value
                                iLine(p).enPoint.ptY = .Cells(4 + p, 5).value
                                ' stVolPnt(p) copies the start point of iLine(p).
                                stVolPnt(p).ptX = .Cells(4 + p, 2).value
                                stVolPnt(p).ptY = .Cells(4 + p, 3).value

                                ' Text rather than value is compared, and only an exact 〇 gives
                                ' TAPER; any other content, including a blank, gives PROPER. The
                                ' road pass below may overwrite either with ROAD.
                                If .Cells(4 + p, 6).Text = "〇" Then
                                    iBorder(p) = BorderType.TAPER
                                Else
                                    iBorder(p) = BorderType.PROPER
                                End If

                                nRow = nRow + 1
                            End If

                        Next
                        ' Repeats the first start point after the last one. For example, rows 4 to
                        ' 8 filled give nRow = 5, so stVolPnt(5) = stVolPnt(0) and the six points
                        ' end where they began. With no rows, nRow is 0 and stVolPnt(0) is copied
                        ' onto itself.
                        stVolPnt(nRow).ptX = stVolPnt(0).ptX
                        stVolPnt(nRow).ptY = stVolPnt(0).ptY

                        nRowD = 0
                        ' A second pass over the same rows reads the road columns G:L; a row
                        ' counts when its G value is not 0, and, as in the first pass, it is
                        ' stored at index p.
                        For p As Integer = 0 To iLineMax - 1
                            'As Integerはバグらない

                            If .Cells(4 + p, 7).value <> 0 Then
                                stRoadType(p).StPoint.ptX = .Cells(4 + p, 7).value
                                stRoadType(p).StPoint.ptY = .Cells(4 + p, 8).value
                                stRoadType(p).EnPoint.ptX = .Cells(4 + p, 9).value
                                stRoadType(p).EnPoint.ptY = .Cells(4 + p, 10).value
                                stRoadType(p).iBrdNum = .Cells(4 + p, 11).value
                                stRoadType(p).iBrdLapNum = .Cells(4 + p, 12).value

                                nRowD = nRowD + 1

                                ' For a road row, column K is taken as an index into iBorder,
                                ' which at this point still has 101 elements, and that line is
                                ' marked ROAD, replacing the TAPER or PROPER set in the first
                                ' pass; for example, K = 2 sets iBorder(2) = ROAD.
                                If .Cells(4 + p, 7).Text <> 0 And .Cells(4 + p, 7).Text <> "" Then
                                    iBorderNum = .Cells(4 + p, 11).value
                                    iBorder(iBorderNum) = BorderType.ROAD

                                End If
                            End If
                        Next
                        ' TotalCnt is the upper index of the road rows; for example, 3 road rows
                        ' give 2, and none gives -1.
                        TotalCnt = nRowD - 1
                        ' ReDim Preserve keeps the leading elements and drops the rest. iLine,
                        ' iBorder and dLoadWide shrink to nRow elements, stVolPnt to nRow + 1 so
                        ' the repeated first point is kept, and stRoadType to nRowD. A zero count
                        ' leaves an empty array with upper bound -1, which the writers' loops then
                        ' skip.
                        ReDim Preserve iLine(nRow - 1)    '要素数について何回も再定義できる
                        ReDim Preserve stVolPnt(nRow)
                        ReDim Preserve iBorder(nRow - 1)
                        ReDim Preserve dLoadWide(nRow - 1)
                        ReDim Preserve stRoadType(nRowD - 1)
                    End With
                    ' Shown inside the sheet loop, once for the matching sheet.
                    MessageBox.Show("読み込みが完了しました。", "確認")

                End If

            Next

            '==================声かけ用======================
            ReDim Preserve stRoadTypeC(nRowA - 1)

            ' With no match, only the warning is shown and KeyRead is left at 0.
            If iSheetKey = 0 Then
                MessageBox.Show("「敷地境界」シートが見つかりません。" & vbCrLf & "読み込みを中止します。", "注意")
            Else
                KeyRead = 1
            End If

            ' oRng and oSheet are assigned only on a match, so they are released only then.
            ' Sheets, the workbook, Workbooks and the application are released on every successful
            ' run, with Quit called before the last release.
            If iSheetKey = 2 Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRng)
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheet)
            End If

            System.Runtime.InteropServices.Marshal.ReleaseComObject(oSheets)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oBook)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oBooks)
            oApp.Quit()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(oApp)

        Catch ex As Exception

            ' Closes the workbook and quits Excel, so that no hidden Excel is left running, and
            ' rethrows with the original stack trace.
            If oBook IsNot Nothing Then oBook.Close(False)
            If oApp IsNot Nothing Then oApp.Quit()
            Throw
        End Try
    End Sub
End Class
