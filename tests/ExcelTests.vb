Imports System.IO
Imports ClosedXML.Excel

''' <summary>
''' The site table to and from Excel through the main window's Excel jobs (書出, 新規, 読込); the
''' window stays open after each.
''' </summary>
Friend Module ExcelSite

    Public Const Sheet As String = "敷地境界（詳細）"

    ''' <summary>
    ''' The table of the marked site, rows 4 on, columns A–L: No., the boundary line, 隅切,
    ''' the opposite road (start, end), iBrdNum, iBrdLapNum.
    ''' </summary>
    Public ReadOnly Table As String() = {
        "1|10000|10000|10000|25000||36000|30000|36000|14000|2|-1",
        "2|10000|25000|30000|25000||34000|4000|0|4000|4|-1",
        "3|30000|25000|30000|12000|||||||",
        "4|30000|12000|28000|10000|〇||||||",
        "5|28000|10000|10000|10000|||||||"}

    ''' <summary>
    ''' Starts the window on a 20000 × 15000 site with a corner cut at the bottom right, and marks
    ''' the right and bottom lines as roads (their far sides picked against the lines' direction)
    ''' and the cut as 隅切.
    ''' </summary>
    Public Function StartMarked(Answer As MessageAnswer) As Form4
        WriteJwc("10000 10000 10000 25000", "10000 25000 30000 25000", "30000 25000 30000 12000",
                 "30000 12000 28000 10000", "28000 10000 10000 10000", "0 4000 34000 4000", "36000 14000 36000 30000")
        Dim f = StartForm(Answer)
        MarkRoad(f, 3, 36000, 14000, 36000, 30000)
        MarkRoad(f, 5, 0, 4000, 34000, 4000)
        f.NumericUpDownLine.Value = 4
        f.ButtonSumikiri.PerformClick()
        Return f
    End Function

    ''' <summary>
    ''' A workbook beside jwc_temp.txt with a sheet "Other", and the given table rows (from row 4)
    ''' on a sheet 敷地境界（詳細） unless Rows is Nothing.
    ''' </summary>
    Public Function Book(Rows As String()) As String
        Dim p = Path.Combine(Path.GetDirectoryName(sFilePathJ), "site.xlsx")
        Using wb As New XLWorkbook
            wb.AddWorksheet("Other").Cell(1, 1).Value = "keep"
            If Rows IsNot Nothing Then
                Dim ws = wb.AddWorksheet(Sheet)
                ws.Range("A1:A3").Merge().Value = "No."
                ws.Range("B1:E1").Merge().Value = "敷地境界線"
                ws.Cell(1, 6).Value = "隅切"
                ws.Cell(1, 7).Value = "反対側道路"
                For r As Integer = 0 To UBound(Rows)
                    Dim v = Rows(r).Split("|"c)
                    For c As Integer = 0 To UBound(v)
                        Dim d As Double
                        If Double.TryParse(v(c), d) Then ws.Cell(4 + r, 1 + c).Value = d Else ws.Cell(4 + r, 1 + c).Value = v(c)
                    Next
                Next
            End If
            wb.SaveAs(p)
        End Using
        Return p
    End Function

    ''' <summary>Row r, columns A–L, as shown, joined by "|".</summary>
    Public Function Row(ws As IXLWorksheet, r As Integer) As String
        Return String.Join("|", Enumerable.Range(1, 12).Select(Function(c) ws.Cell(r, c).GetFormattedString()))
    End Function

End Module

Public Class ExcelExportTests

    <Fact>
    Public Sub ExportReplacesAnOlderLongerTable()
        ExportInto(Enumerable.Range(1, 10).Select(Function(n) $"{n}|{n}|{n}|{n}|{n}|〇|{n}|{n}|{n}|{n}|{n}|{n}").ToArray())
    End Sub

    <Fact>
    Public Sub ExportAddsTheSheet()
        ExportInto(Nothing)
    End Sub

    Private Sub ExportInto(OldRows As String())
        Using Answer As New MessageAnswer
            Using f = StartMarked(Answer)
                Dim p = Book(OldRows)
                f.ExcelOut(p)
                Assert.Contains("確認:書き出しが完了しました。", Answer.Texts)
                Using wb As New XLWorkbook(p)
                    Assert.Equal(2, wb.Worksheets.Count)
                    Assert.Equal("keep", wb.Worksheet("Other").Cell(1, 1).GetString())
                    AssertTable(wb.Worksheet(Sheet))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NewWorkbookHoldsTheTable()
        Using Answer As New MessageAnswer
            Using f = StartMarked(Answer)
                Answer.FileName = Path.Combine(Path.GetDirectoryName(sFilePathJ), "new.xlsx")
                f.ButtonExcelNew.PerformClick()
                Using wb As New XLWorkbook(Answer.FileName)
                    AssertTable(wb.Worksheet(Sheet))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>The headers, their merges and the marked site's rows, with nothing below.</summary>
    Private Sub AssertTable(ws As IXLWorksheet)
        Assert.Equal("No.|敷地境界線|隅切|反対側道路|No.|始点|終点|始点|終点|X座標|Y座標|X座標|Y座標|X座標|Y座標|X座標|Y座標",
                     String.Join("|", "A1 B1 F1 G1 K1 B2 D2 G2 I2 B3 C3 D3 E3 G3 H3 I3 J3".Split(" "c).Select(Function(a) ws.Cell(a).GetString())))
        Assert.Equal({"A1:A3", "B1:E1", "B2:C2", "D2:E2", "F1:F3", "G1:J1", "G2:H2", "I2:J2", "K1:K3"},
                     ws.MergedRanges.Select(Function(m) m.RangeAddress.ToStringRelative()).OrderBy(Function(a) a, StringComparer.Ordinal))
        Assert.Equal(Table, Enumerable.Range(4, 5).Select(Function(r) Row(ws, r)))
        Assert.All(Enumerable.Range(9, 10), Sub(r) Assert.Equal("|||||||||||", Row(ws, r)))
    End Sub

End Class

Public Class ExcelImportTests

    <Fact>
    Public Sub ImportFillsTheSiteAndTheWindowFollows()
        WriteJwc("0 0 1000 0")
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                Assert.False(f.ButtonSokutei.Enabled)
                Dim p = Book(Table)
                f.ExcelRead(p)
                Assert.Contains("確認:読み込みが完了しました。", Answer.Texts)
                Assert.Equal(Table.Select(Function(r) String.Join("|", r.Split("|"c).Skip(1).Take(4))),
                             iLine.Select(Function(l) $"{l.stPoint.ptX}|{l.stPoint.ptY}|{l.enPoint.ptX}|{l.enPoint.ptY}"))
                Assert.Equal({1, 1, 2, 3, 2}, iBorder)
                Assert.Equal({"36000|30000|36000|14000|2|-1", "34000|4000|0|4000|4|-1"},
                             stRoadType.Select(Function(r) $"{r.StPoint.ptX}|{r.StPoint.ptY}|{r.EnPoint.ptX}|{r.EnPoint.ptY}|{r.iBrdNum}|{r.iBrdLapNum}"))
                Assert.Equal(1, TotalCnt)
                Assert.Equal(iLine.Select(Function(l) l.stPoint).Append(iLine(0).stPoint), stVolPnt)
                Assert.True(f.ButtonSokutei.Enabled)
                Assert.Equal(5, f.NumericUpDownLine.Maximum)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportWithoutTheSheetKeepsTheSite()
        Using Answer As New MessageAnswer
            Using f = StartMarked(Answer)
                Dim Lines = DirectCast(iLine.Clone(), Line()), Borders = DirectCast(iBorder.Clone(), Integer()), Roads = DirectCast(stRoadType.Clone(), RoadType())
                Dim Outline = DirectCast(stVolPnt.Clone(), Point())
                f.ExcelRead(Book(Nothing))
                Assert.Contains(Answer.Texts, Function(t) t.Contains("「敷地境界」シートが見つかりません"))
                Assert.Equal(Lines, iLine)
                Assert.Equal(Borders, iBorder)
                Assert.Equal(Roads, stRoadType)
                Assert.Equal(Outline, stVolPnt)
                Assert.Equal(1, TotalCnt)
                Assert.True(f.ButtonSokutei.Enabled)
            End Using
        End Using
    End Sub

End Class
