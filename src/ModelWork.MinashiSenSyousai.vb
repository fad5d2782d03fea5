' Rebuilds the working list of boundary segments from the road-type records in Hairetsu, then
' publishes the results to shared arrays and to NewTextWork. A first pass fills stNewCLine per
' segment. PROPER segments are copied unchanged; the others get a line built from each matching
' road type's two edges and an offset copy of its StPoint–EnPoint segment, and that road type's
' line is also recorded in stRoadCntr. A second pass splits each segment flagged in KousaArea at
' FirstPoint into two entries of stNewC2Line and iBorderC, and a third drops TAPER entries into
' stNewC3Line. Everything runs on shared state, so road-type edges zeroed early are what the later
' NewTextWork calls receive.
Option Strict Off
Option Explicit On

Imports ClassLibraryThings
Partial Public Class ModelWork

    ''' <summary>
    ''' BsMode chooses how matched segments are rebuilt: 0 runs a 5000 distance test per end and may
    ''' split segments, 1 always takes stNewLine, and any other value writes neither stNewCLine(i)
    ''' nor stRoadCntr for road-type segments.
    ''' </summary>
    Public Sub MinashiSenSyousai(BsMode As Integer)
        Dim i, j, k, NormalNum, AreaNum, WorkNum As Integer
        Dim sx, sy, ex, ey As Double
        Dim lx1, ly1, lx2, ly2 As Double
        Dim rx1, ry1, rx2, ry2 As Double
        Dim wk71, wk74 As Double
        Dim wk83, wk84 As Double
        Dim wk91, wk94 As Double
        Dim WorkLine As Hairetsu.Line
        Dim WorkPoint() As Double
        ' WorkPoint holds x1, y1, x2, y2 from the MyCal helpers and is reused for the offset line
        ' and later for an intersection, so its content is whatever the last step wrote.
        ReDim WorkPoint(3)

        ' NormalNum is an upper bound, so the per-segment arrays below get NormalNum + 1 entries,
        ' one per iNewLine segment.
        NormalNum = UBound(Hairetsu.iNewLine)

        Dim FirstPoint(NormalNum) As Hairetsu.Point
        Dim KousaArea(NormalNum) As Integer

        ReDim Hairetsu.stNewCLine(NormalNum)
        ' One stRoadCntr slot per road type is enough: a road type matches only the segment equal
        ' to its iBrdNum, so AreaNum cannot pass this size.
        ReDim Hairetsu.stRoadCntr(UBound(Hairetsu.stRoadType))

        AreaNum = 0
        ' AreaNum counts stRoadCntr entries written; WorkNum counts split segments, i.e. the extra
        ' entries stNewC2Line will need.
        WorkNum = 0
        For i = 0 To NormalNum
            '法面始点　ヘアレットの境界線　両側始点　及び　法面交点　をJJCLから読み取り
            If Hairetsu.iBorderCP(i) = BorderType.PROPER Then
                Hairetsu.stNewCLine(i) = Hairetsu.iNewLine(i)
                ' A non-PROPER segment with no matching road type keeps the default value ReDim
                ' gave stNewCLine(i).
                GoTo Subexit
            End If

            For j = 0 To UBound(Hairetsu.stRoadType)
                ' If several road types share one iBrdNum, each overwrites stNewCLine(i), so the
                ' last match wins, while each adds its own stRoadCntr entry.
                If i = Hairetsu.stRoadType(j).iBrdNum Then
                    sx = Hairetsu.stRoadType(j).StPoint.ptX
                    sy = Hairetsu.stRoadType(j).StPoint.ptY
                    ex = Hairetsu.stRoadType(j).EnPoint.ptX
                    ey = Hairetsu.stRoadType(j).EnPoint.ptY

                    lx1 = Hairetsu.stRoadType(j).StRdEg.stPoint.ptX
                    ly1 = Hairetsu.stRoadType(j).StRdEg.stPoint.ptY
                    lx2 = Hairetsu.stRoadType(j).StRdEg.enPoint.ptX
                    ly2 = Hairetsu.stRoadType(j).StRdEg.enPoint.ptY
                    rx1 = Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX
                    ry1 = Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY
                    rx2 = Hairetsu.stRoadType(j).EnRdEg.enPoint.ptX
                    ry2 = Hairetsu.stRoadType(j).EnRdEg.enPoint.ptY

                    k = 0
                    ' The StPoint–EnPoint segment shifted sideways by 5000 fills WorkPoint; case ②
                    ' intersects the edges against this line.
                    For Each nmlbuf0 As Double In Hairetsu.MyCal.VecParaMoveRight(sx, sy, ex, ey, 5000)
                        WorkPoint(k) = nmlbuf0
                        k += 1
                    Next

                    ' Case ① needs both parts: an edge's far point lies on the segment (tested in
                    ' either direction), and the two edges' unit vectors differ by more than 0.01
                    ' in X or Y, so they do not point the same way.
                    If (Hairetsu.MyCal.JdgLineSegPoint(sx, sy, ex, ey, rx2, ry2) Or
                        Hairetsu.MyCal.JdgLineSegPoint(ex, ey, sx, sy, lx2, ly2)) = True _
                        And (Math.Abs(Hairetsu.MyCal.AxisToUnitC(lx1, ly1, lx2, ly2).amtX - Hairetsu.MyCal.AxisToUnitC(rx1, ry1, rx2, ry2).amtX) > 0.01 _
                        Or Math.Abs(Hairetsu.MyCal.AxisToUnitC(lx1, ly1, lx2, ly2).amtY - Hairetsu.MyCal.AxisToUnitC(rx1, ry1, rx2, ry2).amtY) > 0.01) Then
                        '① RoadEdgeの両端点が法面内外境界線に内接する場合
                        WorkLine.stPoint.ptX = WorkPoint(0)
                        WorkLine.stPoint.ptY = WorkPoint(1)
                        WorkLine.enPoint.ptX = WorkPoint(2)
                        WorkLine.enPoint.ptY = WorkPoint(3)
                        ' With another BsMode, stNewLine is not set here and keeps its value from
                        ' an earlier iteration.
                        If BsMode = 0 Or BsMode = 1 Then
                            Hairetsu.stNewLine.stPoint.ptX = sx
                            Hairetsu.stNewLine.stPoint.ptY = sy
                            Hairetsu.stNewLine.enPoint.ptX = ex
                            Hairetsu.stNewLine.enPoint.ptY = ey
                        End If

                        ' Zeroing both edges affects later steps: the distance test below then
                        ' measures from the origin, and the AddRoadW loop passes all zeros for
                        ' this road type.
                        Hairetsu.stRoadType(j).StRdEg.stPoint.ptX = 0
                        Hairetsu.stRoadType(j).StRdEg.stPoint.ptY = 0
                        Hairetsu.stRoadType(j).StRdEg.enPoint.ptX = 0
                        Hairetsu.stRoadType(j).StRdEg.enPoint.ptY = 0
                        Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX = 0
                        Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY = 0
                        Hairetsu.stRoadType(j).EnRdEg.enPoint.ptX = 0
                        Hairetsu.stRoadType(j).EnRdEg.enPoint.ptY = 0
                        GoTo Subpass
                    End If

                    '② RoadEdgeの両端点が法面内外境界線に外接する場合
                    wk74 = Hairetsu.MyCal.LineIntSecC(WorkPoint(0), WorkPoint(1), WorkPoint(2), WorkPoint(3), Hairetsu.stRoadType(j).StRdEg.stPoint.ptX, Hairetsu.stRoadType(j).StRdEg.stPoint.ptY, Hairetsu.stRoadType(j).StRdEg.enPoint.ptX, Hairetsu.stRoadType(j).StRdEg.enPoint.ptY).ptX
                    wk84 = Hairetsu.MyCal.LineIntSecC(WorkPoint(0), WorkPoint(1), WorkPoint(2), WorkPoint(3), Hairetsu.stRoadType(j).StRdEg.stPoint.ptX, Hairetsu.stRoadType(j).StRdEg.stPoint.ptY, Hairetsu.stRoadType(j).StRdEg.enPoint.ptX, Hairetsu.stRoadType(j).StRdEg.enPoint.ptY).ptY
                    wk83 = Hairetsu.MyCal.LineIntSecC(WorkPoint(0), WorkPoint(1), WorkPoint(2), WorkPoint(3), Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX, Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY, Hairetsu.stRoadType(j).EnRdEg.enPoint.ptX, Hairetsu.stRoadType(j).EnRdEg.enPoint.ptY).ptX
                    wk94 = Hairetsu.MyCal.LineIntSecC(WorkPoint(0), WorkPoint(1), WorkPoint(2), WorkPoint(3), Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX, Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY, Hairetsu.stRoadType(j).EnRdEg.enPoint.ptX, Hairetsu.stRoadType(j).EnRdEg.enPoint.ptY).ptY
                    ' In case ② WorkLine runs between the offset line's crossings with the start
                    ' and end edges, while stNewLine joins the two edges' midpoints, e.g. an edge
                    ' (0,0)–(0,8000) gives (0,4000).
                    WorkLine.stPoint.ptX = wk74
                    WorkLine.stPoint.ptY = wk84
                    WorkLine.enPoint.ptX = wk83
                    WorkLine.enPoint.ptY = wk94
                    Hairetsu.stNewLine.stPoint.ptX = (Hairetsu.stRoadType(j).StRdEg.stPoint.ptX + Hairetsu.stRoadType(j).StRdEg.enPoint.ptX) / 2
                    Hairetsu.stNewLine.stPoint.ptY = (Hairetsu.stRoadType(j).StRdEg.stPoint.ptY + Hairetsu.stRoadType(j).StRdEg.enPoint.ptY) / 2
                    Hairetsu.stNewLine.enPoint.ptX = (Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX + Hairetsu.stRoadType(j).EnRdEg.enPoint.ptX) / 2
                    Hairetsu.stNewLine.enPoint.ptY = (Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY + Hairetsu.stRoadType(j).EnRdEg.enPoint.ptY) / 2

Subpass:
                    If BsMode = 0 Then

                        '法面センターラインと法面境界線の接続
                        wk71 = Math.Sqrt((Hairetsu.stRoadType(j).StRdEg.stPoint.ptX - Hairetsu.stNewLine.stPoint.ptX) ^ 2 + (Hairetsu.stRoadType(j).StRdEg.stPoint.ptY - Hairetsu.stNewLine.stPoint.ptY) ^ 2)
                        wk91 = Math.Sqrt((Hairetsu.stRoadType(j).EnRdEg.stPoint.ptX - Hairetsu.stNewLine.enPoint.ptX) ^ 2 + (Hairetsu.stRoadType(j).EnRdEg.stPoint.ptY - Hairetsu.stNewLine.enPoint.ptY) ^ 2)

                        ' Each distance runs from an edge's start point to the matching stNewLine
                        ' end, which in case ② is half the edge length: an 8000 edge gives 4000
                        ' and keeps the midpoint, a 12000 edge gives 6000 and switches that end to
                        ' WorkLine.
                        If wk71 <= 5000 And wk91 <= 5000 Then
                            Hairetsu.stNewCLine(i).stPoint.ptX = Hairetsu.stNewLine.stPoint.ptX
                            Hairetsu.stNewCLine(i).stPoint.ptY = Hairetsu.stNewLine.stPoint.ptY
                            Hairetsu.stNewCLine(i).enPoint.ptX = Hairetsu.stNewLine.enPoint.ptX
                            Hairetsu.stNewCLine(i).enPoint.ptY = Hairetsu.stNewLine.enPoint.ptY
                        ElseIf wk71 > 5000 And wk91 > 5000 Then
                            Hairetsu.stNewCLine(i).stPoint.ptX = WorkLine.stPoint.ptX
                            Hairetsu.stNewCLine(i).stPoint.ptY = WorkLine.stPoint.ptY
                            Hairetsu.stNewCLine(i).enPoint.ptX = WorkLine.enPoint.ptX
                            Hairetsu.stNewCLine(i).enPoint.ptY = WorkLine.enPoint.ptY
                        ElseIf wk71 <= 5000 And wk91 > 5000 Then
                            Hairetsu.stNewCLine(i).stPoint.ptX = Hairetsu.stNewLine.stPoint.ptX
                            Hairetsu.stNewCLine(i).stPoint.ptY = Hairetsu.stNewLine.stPoint.ptY
                            Hairetsu.stNewCLine(i).enPoint.ptX = WorkLine.enPoint.ptX
                            Hairetsu.stNewCLine(i).enPoint.ptY = WorkLine.enPoint.ptY
                            ' Adding 1 - KousaArea(i) counts segment i only the first time it is
                            ' flagged, so repeated matches do not over-size stNewC2Line.
                            WorkNum += 1 - KousaArea(i)

                            KousaArea(i) = 1

                            lx1 = WorkLine.stPoint.ptX
                            ly1 = WorkLine.stPoint.ptY
                            lx2 = WorkLine.enPoint.ptX
                            ly2 = WorkLine.enPoint.ptY

                            rx1 = Hairetsu.stNewLine.stPoint.ptX
                            ry1 = Hairetsu.stNewLine.stPoint.ptY
                            rx2 = Hairetsu.stNewLine.enPoint.ptX
                            ry2 = Hairetsu.stNewLine.enPoint.ptY

                            k = 0
                            ' The mixed line takes one end from each line, so the crossing of
                            ' WorkLine and stNewLine becomes FirstPoint(i), the split point used
                            ' in the second pass; overwriting lx/rx here is harmless because each
                            ' j re-reads them.
                            For Each nmlbuf0 As Double In Hairetsu.MyCal.LineIntSec(lx1, ly1, lx2, ly2, rx1, ry1, rx2, ry2)
                                WorkPoint(k) = nmlbuf0
                                k += 1
                            Next

                            FirstPoint(i).ptX = WorkPoint(0)
                            FirstPoint(i).ptY = WorkPoint(1)

                        ElseIf wk71 > 5000 And wk91 <= 5000 Then
                            ' Mirror of the previous branch: start from WorkLine, end from
                            ' stNewLine, with the same split-point bookkeeping.
                            Hairetsu.stNewCLine(i).stPoint.ptX = WorkLine.stPoint.ptX
                            Hairetsu.stNewCLine(i).stPoint.ptY = WorkLine.stPoint.ptY
                            Hairetsu.stNewCLine(i).enPoint.ptX = Hairetsu.stNewLine.enPoint.ptX
                            Hairetsu.stNewCLine(i).enPoint.ptY = Hairetsu.stNewLine.enPoint.ptY
                            WorkNum += 1 - KousaArea(i)

                            KousaArea(i) = 1

                            lx1 = WorkLine.stPoint.ptX
                            ly1 = WorkLine.stPoint.ptY
                            lx2 = WorkLine.enPoint.ptX
                            ly2 = WorkLine.enPoint.ptY

                            rx1 = Hairetsu.stNewLine.stPoint.ptX
                            ry1 = Hairetsu.stNewLine.stPoint.ptY
                            rx2 = Hairetsu.stNewLine.enPoint.ptX
                            ry2 = Hairetsu.stNewLine.enPoint.ptY

                            k = 0
                            For Each nmlbuf0 As Double In Hairetsu.MyCal.LineIntSec(lx1, ly1, lx2, ly2, rx1, ry1, rx2, ry2)
                                WorkPoint(k) = nmlbuf0
                                k += 1
                            Next

                            FirstPoint(i).ptX = WorkPoint(0)
                            FirstPoint(i).ptY = WorkPoint(1)
                        End If

                        ' stRoadCntr is filled in match order through AreaNum, not by segment
                        ' index, and always takes stNewLine, whatever distance branch was chosen.
                        Hairetsu.stRoadCntr(AreaNum).stPoint.ptX = Hairetsu.stNewLine.stPoint.ptX
                        Hairetsu.stRoadCntr(AreaNum).stPoint.ptY = Hairetsu.stNewLine.stPoint.ptY
                        Hairetsu.stRoadCntr(AreaNum).enPoint.ptX = Hairetsu.stNewLine.enPoint.ptX
                        Hairetsu.stRoadCntr(AreaNum).enPoint.ptY = Hairetsu.stNewLine.enPoint.ptY
                        AreaNum += 1
                    ElseIf BsMode = 1 Then
                        ' BsMode 1 never flags a split, so WorkNum stays 0 and stNewC2Line ends up
                        ' the same length as stNewCLine.
                        Hairetsu.stNewCLine(i).stPoint.ptX = Hairetsu.stNewLine.stPoint.ptX
                        Hairetsu.stNewCLine(i).stPoint.ptY = Hairetsu.stNewLine.stPoint.ptY
                        Hairetsu.stNewCLine(i).enPoint.ptX = Hairetsu.stNewLine.enPoint.ptX
                        Hairetsu.stNewCLine(i).enPoint.ptY = Hairetsu.stNewLine.enPoint.ptY
                        Hairetsu.stRoadCntr(AreaNum).stPoint.ptX = Hairetsu.stNewLine.stPoint.ptX
                        Hairetsu.stRoadCntr(AreaNum).stPoint.ptY = Hairetsu.stNewLine.stPoint.ptY
                        Hairetsu.stRoadCntr(AreaNum).enPoint.ptX = Hairetsu.stNewLine.enPoint.ptX
                        Hairetsu.stRoadCntr(AreaNum).enPoint.ptY = Hairetsu.stNewLine.enPoint.ptY
                        AreaNum += 1
                    End If


                End If
            Next j
Subexit:
        Next i

        ' Trims stRoadCntr to the entries written; with AreaNum 0 the result is an empty array.
        ReDim Preserve Hairetsu.stRoadCntr(AreaNum - 1)

        NormalNum = UBound(Hairetsu.stNewCLine)

        ' Each flagged segment becomes two entries, so these arrays hold NormalNum + 1 + WorkNum
        ' entries.
        ReDim Hairetsu.stNewC2Line(NormalNum + WorkNum)
        ReDim Hairetsu.iBorderC(NormalNum + WorkNum)

        k = 0
        For i = 0 To NormalNum

            ' k counts entries inserted so far and shifts later segments up; with segments 0,1,2
            ' and only 1 flagged, output 0←0, 1 and 2←halves of 1, 3←2.
            If KousaArea(i) <> 1 Then
                Hairetsu.stNewC2Line(i + k) = Hairetsu.stNewCLine(i)
                Hairetsu.iBorderC(i + k) = Hairetsu.iBorderCP(i)
            Else
                Hairetsu.stNewC2Line(i + k).stPoint.ptX = Hairetsu.stNewCLine(i).stPoint.ptX
                Hairetsu.stNewC2Line(i + k).stPoint.ptY = Hairetsu.stNewCLine(i).stPoint.ptY
                Hairetsu.stNewC2Line(i + k).enPoint.ptX = FirstPoint(i).ptX
                Hairetsu.stNewC2Line(i + k).enPoint.ptY = FirstPoint(i).ptY
                Hairetsu.stNewC2Line(i + k + 1).stPoint.ptX = FirstPoint(i).ptX
                Hairetsu.stNewC2Line(i + k + 1).stPoint.ptY = FirstPoint(i).ptY
                Hairetsu.stNewC2Line(i + k + 1).enPoint.ptX = Hairetsu.stNewCLine(i).enPoint.ptX
                Hairetsu.stNewC2Line(i + k + 1).enPoint.ptY = Hairetsu.stNewCLine(i).enPoint.ptY
                Hairetsu.iBorderC(i + k) = Hairetsu.iBorderCP(i)
                ' The first half keeps the original border type; the second half, from
                ' FirstPoint(i) to the original end, gets code 4.
                Hairetsu.iBorderC(i + k + 1) = 4
                k += 1
            End If
        Next i


        NormalNum = UBound(Hairetsu.stNewC2Line)

        ReDim Hairetsu.stNewC3Line(NormalNum)

        k = 0
        j = 0
        i=0
        ' WorkNum is reused as the index; k and j both count kept entries, and i counts dropped
        ' TAPER entries.
        For WorkNum = 0 To NormalNum
            If Hairetsu.iBorderC(WorkNum) <> BorderType.TAPER Then
                Hairetsu.stNewC3Line(k) = Hairetsu.stNewC2Line(WorkNum)
                k += 1
                j += 1
            Else
                i = i + 1
            End If
        Next WorkNum

        '2014/12/03 0になる場合はリダイメンションしない
        If j <> 0 Then
            ' stNewC3Line was sized for every stNewC2Line entry and is trimmed to the kept ones;
            ' CngFlg is set only on this path.
            ReDim Preserve Hairetsu.stNewC3Line(j - 1)
            CngFlg = 1
        Else
            ' When every entry is TAPER, stNewC3Line keeps its full size of default entries,
            ' CngFlg is not set, and NewTextWork, dLoadWide and stLineC are left unchanged.
            Exit Sub
        End If

        NormalNum = UBound(Hairetsu.stRoadType)
        ' RoadWNum receives the upper bound of stRoadType, not its count, before RoadWBoundary
        ' runs.
        NewTextWork.RoadWNum = NormalNum
        NewTextWork.RoadWBoundary()

        For i = 0 To UBound(Hairetsu.stRoadType)

            ' Each road type is passed as the far ends of both edges, then their near ends, then
            ' its index.
            lx1 = Hairetsu.stRoadType(i).StRdEg.enPoint.ptX
            ly1 = Hairetsu.stRoadType(i).StRdEg.enPoint.ptY
            lx2 = Hairetsu.stRoadType(i).EnRdEg.enPoint.ptX
            ly2 = Hairetsu.stRoadType(i).EnRdEg.enPoint.ptY
            rx1 = Hairetsu.stRoadType(i).StRdEg.stPoint.ptX
            ry1 = Hairetsu.stRoadType(i).StRdEg.stPoint.ptY
            rx2 = Hairetsu.stRoadType(i).EnRdEg.stPoint.ptX
            ry2 = Hairetsu.stRoadType(i).EnRdEg.stPoint.ptY

            NewTextWork.AddRoadW(lx1, ly1, lx2, ly2, rx1, ry1, rx2, ry2, i)
        Next

        ' dLoadWide is indexed like stNewC2Line, TAPER entries included, not like stNewC3Line or
        ' stLineC.
        ReDim Hairetsu.dLoadWide(UBound(Hairetsu.iBorderC))
        For i = 0 To UBound(Hairetsu.iBorderC)
            Hairetsu.dLoadWide(i) = Hairetsu.iBorderC(i)
        Next

        ReDim Hairetsu.stLineC(UBound(Hairetsu.stNewC3Line))
        For i = 0 To UBound(Hairetsu.stNewC3Line)
            lx1 = Hairetsu.stNewC3Line(i).stPoint.ptX
            ly1 = Hairetsu.stNewC3Line(i).stPoint.ptY
            lx2 = Hairetsu.stNewC3Line(i).enPoint.ptX
            ly2 = Hairetsu.stNewC3Line(i).enPoint.ptY

            Hairetsu.stLineC(i).stPoint.ptX = lx1
            Hairetsu.stLineC(i).stPoint.ptY = ly1
            Hairetsu.stLineC(i).enPoint.ptX = lx2
            Hairetsu.stLineC(i).enPoint.ptY = ly2
        Next i

    End Sub

End Class
