''' <summary>
''' Checks a closed outline stored as an ordered array of Line segments, and counts days to a date.
''' ChckLine first merges neighbouring segments that pass MyCal's JdgLineIncruding and
''' JdgLineSegPointL tests. It then offsets each remaining edge by the shared SetBckDst through
''' MyCal and joins neighbours at their offset corners. Finally it compares the two outlines' areas
''' through AreaCal. JdgPntInPoly calls JdgPntOnLine for each edge before falling back to an
''' odd/even count of edge crossings along a long ray; where coordinates are compared for equality,
''' a fixed 0.001 tolerance is used.
''' </summary>
Module ChckWork

    ''' <summary>
    ''' ラインの重複チェック
    ''' </summary>
    ''' <param name="stChckLine"></param>
    ''' <remarks></remarks>
    Public Function ChckLine(ByVal stChckLine() As Line) As Boolean

        ' ChckLine returns True only when the offset outline has a nonzero area smaller than the
        ' merged outline's. The array is passed ByVal, so element writes made before the first
        ' ReDim Preserve land in the caller's array, while the shrunk arrays stay local.
        Dim i As Integer
        Dim ii As Integer
        Dim j As Integer
        Dim k As Integer

        Dim X1 As Double
        Dim Y1 As Double
        Dim X2 As Double
        Dim Y2 As Double

        Dim X3 As Double
        Dim Y3 As Double
        Dim X4 As Double
        Dim Y4 As Double

        ' MrgFlg records whether line i was already written out in merged form during this scan,
        ' so that its plain copy is skipped.
        Dim MrgFlg As Integer

        Dim SetBckDis As Single
        Dim dblPX1 As Double
        Dim dblPY1 As Double
        Dim dblPX2 As Double
        Dim dblPY2 As Double
        Dim dblBX1 As Double
        Dim dblBY1 As Double
        Dim dblBX2 As Double
        Dim dblBY2 As Double
        Dim idbB As Integer
        Dim dblP1 As Object

        Dim AreaVal As Double
        Dim sngAreaSum As Double

        Dim loopCounter As Integer = 0

        ' Eleven fixed passes run, each compacting the array in place with j as the write index. A
        ' pass that merges nothing rewrites the same lines in the same order.
        For loopCounter = 0 To 10

            j = 0
            ' k is read again on each pass because the previous ReDim Preserve may have shortened
            ' the array.
            k = UBound(stChckLine)

            ' Writes go to slot j while reads come from slot i; since j never passes i, no unread
            ' line is overwritten, though the inner scan does see the already compacted lines in
            ' slots below i.
            For i = 0 To k

                X1 = stChckLine(i).stPoint.ptX
                Y1 = stChckLine(i).stPoint.ptY
                X2 = stChckLine(i).enPoint.ptX
                Y2 = stChckLine(i).enPoint.ptY

                MrgFlg = 0

                For ii = 0 To k

                    X3 = stChckLine(ii).stPoint.ptX
                    Y3 = stChckLine(ii).stPoint.ptY
                    X4 = stChckLine(ii).enPoint.ptX
                    Y4 = stChckLine(ii).enPoint.ptY

                    ' VB's And does not short-circuit, so JdgLineIncruding is also called for the
                    ' pair where i equals ii, and only its result is discarded.
                    If Not (i = ii) And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, X3, Y3, X4, Y4) Then

                        ' Both JdgLineSegPointL tests must pass: line i's end against line ii, and
                        ' line ii's start against line i. The merged line then runs from line i's
                        ' start to line ii's end, for example (0,0)-(5,0) with (3,0)-(9,0) would
                        ' become (0,0)-(9,0) if MyCal accepts both points.
                        If MyCal.JdgLineSegPointL(X2, Y2, X3, Y3, X4, Y4) And MyCal.JdgLineSegPointL(X3, Y3, X1, Y1, X2, Y2) Then

                            MrgFlg = 1
                            stChckLine(j).stPoint.ptX = X1
                            stChckLine(j).stPoint.ptY = Y1
                            stChckLine(j).enPoint.ptX = X4
                            stChckLine(j).enPoint.ptY = Y4
                            j = j + 1

                            ' Raising i here, on top of Next i's own step, skips the next line in
                            ' array order whichever ii matched; at the last index there is nothing
                            ' to skip.
                            If Not (i >= k) Then

                                i = i + 1
                                Exit For

                            Else

                                Exit For

                            End If

                        Else

                            ' The scan stops at the first ii that passes JdgLineIncruding even
                            ' when the point tests fail, so later candidates for line i are never
                            ' checked.
                            Exit For

                        End If
                    End If
                Next ii

                If MrgFlg = 0 Then
                    stChckLine(j).stPoint.ptX = X1
                    stChckLine(j).stPoint.ptY = Y1
                    stChckLine(j).enPoint.ptX = X2
                    stChckLine(j).enPoint.ptY = Y2
                    j = j + 1
                End If

            Next i

            ReDim Preserve stChckLine(j - 1)

        Next loopCounter

        ' A merge in the last pass leaves k past the shrunk array, so the last line is taken anew.
        k = UBound(stChckLine)
        ' The closing pair, last line then first, gets the same two tests because the outline is
        ' closed. This indexes both ends, so the input must hold at least one line.
        X1 = stChckLine(k).stPoint.ptX
        Y1 = stChckLine(k).stPoint.ptY
        X2 = stChckLine(k).enPoint.ptX
        Y2 = stChckLine(k).enPoint.ptY

        X3 = stChckLine(0).stPoint.ptX
        Y3 = stChckLine(0).stPoint.ptY
        X4 = stChckLine(0).enPoint.ptX
        Y4 = stChckLine(0).enPoint.ptY

        If Not (i = ii) And MyCal.JdgLineIncruding(X1, Y1, X2, Y2, X3, Y3, X4, Y4) Then

            If MyCal.JdgLineSegPointL(X2, Y2, X3, Y3, X4, Y4) And MyCal.JdgLineSegPointL(X3, Y3, X1, Y1, X2, Y2) Then

                ' On a match only the last line changes, now ending at the first line's start
                ' point; the first line stays and no line is removed.
                stChckLine(k).stPoint.ptX = X1
                stChckLine(k).stPoint.ptY = Y1
                stChckLine(k).enPoint.ptX = X3
                stChckLine(k).enPoint.ptY = Y3

            End If
        End If

        ' k now counts lines rather than giving the upper bound. stBackUp gets twice that many
        ' slots, and only the first k are filled below, so the rest keep the all-zero default Line
        ' value.
        k = UBound(stChckLine) + 1
        Dim stBackUp As Line() = New Line(k * 2 - 1) {}
        Dim d(3) As Double
        Dim dd(3) As Double

        ' The merged outline's area is taken before offsetting. Both areas are divided by
        ' 1,000,000, so the division does not change the comparison at the end.
        AreaVal = Math.Abs(AreaCal(stChckLine) / 1000000)

        ' For each edge, this edge and the following one (edge 0 after the last) are offset by the
        ' same SetBckDst. Their shared corner becomes the end of slot i-1 and the start of the
        ' following slot.
        For i = 1 To k

            X1 = stChckLine(i - 1).stPoint.ptX
            Y1 = stChckLine(i - 1).stPoint.ptY
            X2 = stChckLine(i - 1).enPoint.ptX
            Y2 = stChckLine(i - 1).enPoint.ptY

            SetBckDis = SetBckDst
            j = 0

            ' The results are read in order as start X, start Y, end X, end Y of the moved line; d
            ' has four slots, so a fifth value would overflow it.
            For Each dblP1 In MyCal.VecParaMoveRight(X1, Y1, X2, Y2, SetBckDis)
                d(j) = dblP1
                j = j + 1
            Next
            dblPX1 = d(0)
            dblPY1 = d(1)
            dblPX2 = d(2)
            dblPY2 = d(3)

            If Not i = k Then

                dblBX1 = stChckLine(i - 1 + 1).stPoint.ptX
                dblBY1 = stChckLine(i - 1 + 1).stPoint.ptY
                dblBX2 = stChckLine(i - 1 + 1).enPoint.ptX
                dblBY2 = stChckLine(i - 1 + 1).enPoint.ptY
                j = 0

                d = New Double(3) {}
                For Each dblP1 In MyCal.VecParaMoveRight(dblBX1, dblBY1, dblBX2, dblBY2, SetBckDis)
                    d(j) = dblP1
                    j = j + 1
                Next

                dblBX1 = d(0)
                dblBY1 = d(1)
                dblBX2 = d(2)
                dblBY2 = d(3)

                ' When this edge's offset end and the next edge's offset start agree within 0.001
                ' on both axes, that point is the corner and no intersection is computed.
                If (Math.Abs(dblPX2 - dblBX1) < 0.001 And Math.Abs(dblPY2 - dblBY1) < 0.001 = True) Then

                    stBackUp(i - 1).enPoint.ptX = dblPX2
                    stBackUp(i - 1).enPoint.ptY = dblPY2
                    stBackUp(i - 1 + 1).stPoint.ptX = dblPX2
                    stBackUp(i - 1 + 1).stPoint.ptY = dblPY2

                Else

                    idbB = 0
                    ' Otherwise the corner is where the two offset lines cross, taken from the
                    ' first two values LineIntSecL yields; dd holds at most four.
                    For Each dblP1 In MyCal.LineIntSecL(dblPX1, dblPY1, dblPX2, dblPY2, dblBX1, dblBY1, dblBX2, dblBY2)
                        dd(idbB) = dblP1
                        idbB = idbB + 1
                    Next
                    stBackUp(i - 1).enPoint.ptX = dd(0)
                    stBackUp(i - 1).enPoint.ptY = dd(1)
                    stBackUp(i - 1 + 1).stPoint.ptX = dd(0)
                    stBackUp(i - 1 + 1).stPoint.ptY = dd(1)

                End If


            ElseIf i = k Then

                ' For the last edge the neighbour is edge 0, which closes the outline. Slot 0's
                ' start is written here, after its end was written in the first iteration.
                dblBX1 = stChckLine(0).stPoint.ptX
                dblBY1 = stChckLine(0).stPoint.ptY
                dblBX2 = stChckLine(0).enPoint.ptX
                dblBY2 = stChckLine(0).enPoint.ptY
                j = 0

                d = New Double(3) {}
                For Each dblP1 In MyCal.VecParaMoveRight(dblBX1, dblBY1, dblBX2, dblBY2, SetBckDis)
                    d(j) = dblP1
                    j = j + 1
                Next

                dblBX1 = d(0)
                dblBY1 = d(1)
                dblBX2 = d(2)
                dblBY2 = d(3)

                If (Math.Abs(dblPX2 - dblBX1) < 0.001 And Math.Abs(dblPY2 - dblBY1) < 0.001 = True) Then

                    stBackUp(i - 1).enPoint.ptX = dblPX2
                    stBackUp(i - 1).enPoint.ptY = dblPY2
                    stBackUp(0).stPoint.ptX = dblPX2
                    stBackUp(0).stPoint.ptY = dblPY2

                Else

                    idbB = 0
                    For Each dblP1 In MyCal.LineIntSecL(dblPX1, dblPY1, dblPX2, dblPY2, dblBX1, dblBY1, dblBX2, dblBY2)
                        dd(idbB) = dblP1
                        idbB = idbB + 1
                    Next
                    stBackUp(i - 1).enPoint.ptX = dd(0)
                    stBackUp(i - 1).enPoint.ptY = dd(1)
                    stBackUp(0).stPoint.ptX = dd(0)
                    stBackUp(0).stPoint.ptY = dd(1)


                End If

            End If

        Next

        ' Trims the unfilled tail: for 4 lines stBackUp has 8 slots and the last 4 stay zero, so k
        ' is 7, idbB is 4, and the array is cut to indices 0 to 3.
        idbB = 0
        k = UBound(stBackUp)
        For i = 0 To k
            ' A slot whose start and end are both exactly (0,0) counts as unused, and the trim
            ' keeps the leading entries. A real vertex at the origin still has its other end set.
            If stBackUp(i).stPoint.ptX = 0 And stBackUp(i).stPoint.ptY = 0 And stBackUp(i).enPoint.ptX = 0 And stBackUp(i).enPoint.ptY = 0 Then
                idbB = idbB + 1
            End If
        Next

        ' When one slot or fewer would remain, one slot is kept, and AreaCal returns 0 for it.
        If k - idbB > 0 Then
            ReDim Preserve stBackUp(k - idbB)
        Else
            ReDim Preserve stBackUp(0)
        End If

        sngAreaSum = Math.Abs(AreaCal(stBackUp)) / 1000000

        ' With an offset area of zero, or an offset area equal to or larger than the merged one,
        ' the result is False.
        If sngAreaSum > 0 And AreaVal > sngAreaSum Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' 点がポリゴン内部にあるか判断する
    ''' </summary>
    ''' <param name="stLine"></param>
    ''' <param name="X1"></param>
    ''' <param name="Y1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JdgPntInPoly(ByRef stLine() As Line, X1 As Double, Y1 As Double) As Boolean

        ' A point lying on any edge counts as inside; otherwise the parity of ray crossings
        ' decides.
        JdgPntInPoly = False

        'ポリゴン判定（数値は大きくしておく）
        Dim ux, dx, dy As Double
        ' The ray runs 1,000,000 units in X and rises by 1 in Y, so it is tilted slightly off
        ' horizontal. Edges lying farther to the right than its end are never crossed.
        ux = 1000000

        dx = X1 + ux
        dy = Y1 + 1

        Dim i As Integer
        Dim sx, sy, ex, ey As Double

        Dim cnt As Integer = 0
        Dim lin As Integer

        lin = 0
        ' Every edge is checked with no early exit. lin marks a point found on at least one edge,
        ' which skips the crossing count.
        For i = 0 To UBound(stLine)
            sx = stLine(i).stPoint.ptX
            sy = stLine(i).stPoint.ptY
            ex = stLine(i).enPoint.ptX
            ey = stLine(i).enPoint.ptY
            If JdgPntOnLine(X1, Y1, sx, sy, ex, ey) = True Then
                JdgPntInPoly = True
                lin = 1
            End If
        Next

        cnt = 0
        If lin = 0 Then
            For i = 0 To UBound(stLine)
                sx = stLine(i).stPoint.ptX
                sy = stLine(i).stPoint.ptY
                ex = stLine(i).enPoint.ptX
                ey = stLine(i).enPoint.ptY
                ' Example: for the square (0,0)-(10,10) and the point (5,5), the ray to
                ' (1000005,6) meets only the edge at X = 10; if JdgLineIntSec reports that
                ' crossing, cnt is 1 and the result is True.
                If MyCal.JdgLineIntSec(X1, Y1, dx, dy, sx, sy, ex, ey) = True Then
                    cnt = cnt + 1
                End If
            Next

            ' An even count, including zero, falls through to the False set at the top.
            If cnt Mod 2 <> 0 Then
                Return True
            End If
        End If

    End Function

    ''' <summary>
    ''' 点が辺上にあるか判断する
    ''' </summary>
    ''' <param name="X1"></param>
    ''' <param name="Y1"></param>
    ''' <param name="X3"></param>
    ''' <param name="Y3"></param>
    ''' <param name="X4"></param>
    ''' <param name="Y4"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JdgPntOnLine(X1 As Double, Y1 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean

        Dim Slope As Double

        JdgPntOnLine = False

        ' Either endpoint matching within 0.001 on both axes counts as lying on the segment,
        ' before any slope test.
        If (Math.Abs(X1 - X3) < 0.001 And Math.Abs(Y1 - Y3) < 0.001 = True) Or (Math.Abs(X1 - X4) < 0.001 And Math.Abs(Y1 - Y4) < 0.001 = True) Then
            JdgPntOnLine = True
        Else
            ' Segments narrower than 0.001 in X are handled as vertical, which also avoids
            ' dividing by a near-zero X difference.
            If Math.Abs(X4 - X3) < 0.001 Then
                '垂直線
                If Math.Abs(X1 - X3) < 0.001 Then


                    ' The Y range is inclusive with no tolerance, and it works whichever endpoint
                    ' is higher.
                    If Y4 > Y3 Then
                        If Y1 >= Y3 And Y1 <= Y4 Then
                            JdgPntOnLine = True
                        End If
                    Else
                        If Y1 <= Y3 And Y1 >= Y4 Then
                            JdgPntOnLine = True
                        End If
                    End If

                End If
            Else
                Slope = (Y4 - Y3) / (X4 - X3)
                Dim Intercept As Double = Y3 - (Slope * X3)

                ' The tolerance is measured along Y, not as perpendicular distance. For
                ' (0,0)-(10,5), Slope is 0.5 and Intercept 0; point (4,2) differs by 0 and lies
                ' within X 0 to 10, so the result is True, while (12,6) is on the line but outside
                ' the range.
                If Math.Abs(Y1 - (Slope * X1 + Intercept)) < 0.001 Then

                    If X4 > X3 Then
                        If X1 >= X3 And X1 <= X4 Then
                            JdgPntOnLine = True
                        End If
                    Else
                        If X1 <= X3 And X1 >= X4 Then
                            JdgPntOnLine = True
                        End If
                    End If

                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' 面積計算(シューレースの公式)
    ''' </summary>
    ''' <param name="stLine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AreaCal(stLine() As Line) As Double

        Dim i As Integer
        Dim X, YMae, YAto As Double
        Dim Sum As Double = 0

        i = UBound(stLine)

        ' Fewer than three lines, including an empty array whose UBound is -1, give 0.
        If i < 2 Then
            Return 0
        End If

        ' Only start points are read, as the vertices in order, and the neighbouring Y values wrap
        ' between the first and last lines.
        For ii As Integer = 0 To i
            If ii = 0 Then
                X = stLine(ii).stPoint.ptX
                YMae = stLine(i).stPoint.ptY
                YAto = stLine(ii + 1).stPoint.ptY
            ElseIf ii < i Then
                X = stLine(ii).stPoint.ptX
                YMae = stLine(ii - 1).stPoint.ptY
                YAto = stLine(ii + 1).stPoint.ptY
            Else
                X = stLine(i).stPoint.ptX
                YMae = stLine(i - 1).stPoint.ptY
                YAto = stLine(0).stPoint.ptY
            End If
            ' Example: starts (0,0), (10,0), (10,10), (0,10) give the terms 0, 100, 100 and 0, a
            ' sum of 200, and an area of 100. The sign follows the direction of travel, so callers
            ' here take Math.Abs.
            Sum = Sum + (X * (YAto - YMae))
        Next ii
        Return Sum / 2

    End Function

    ''' <summary>
    ''' 期限のチェック
    ''' </summary>
    ''' <param name="compareDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LimitChck(compareDate As Date) As Single

        ' Today is midnight of the current day, so a compareDate three days back at noon gives
        ' 2.5. A date in the future gives a negative value, and the result is narrowed to Single.
        Return (DateTime.Today - compareDate).TotalDays

    End Function

End Module
