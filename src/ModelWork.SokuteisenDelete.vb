' Clears the two offset lines of each wide segment and pulls the ends of the narrow offset lines
' beside it onto that segment's boundary line, working in place on the shared Hairetsu arrays. The
' work runs in three passes, in order: segment 0 with its wrap-around neighbours, then the inner
' segments 1 to tempCount - 1, then the last segment with the wrap back to segment 0. Within each
' pass stLine5 is handled before stLine10. Each neighbour adjustment makes the same choice: a
' vertical-line case split, a slope test for near-parallel lines, a point from
' Hairetsu.MyCal.LineIntSec, and a per-axis distance limit built from
' VectortoUnit(AxistoVector(...)). Because every pass reads the current array contents, a point
' moved in an earlier pass is what a later pass sees.
Partial Public Class ModelWork
    ''' <summary>
    ''' Removes the two offset lines, stLine5 and stLine10, of every segment whose
    ''' dLoadWideM is greater than 1, and leaves both of their points at (0,0). Each neighbour that
    ''' is kept (width 1 or less) is then moved to meet the removed segment's boundary line in iLineM.
    ''' The previous neighbour has its end point moved, and the next neighbour has its start point
    ''' moved. The path is treated as closed: segment 0's previous is the last segment, and the last
    ''' segment's next is segment 0. stLine5, stLine10 and dLoadWideM are indexed by the same k as
    ''' iLineM, so each needs at least UBound(iLineM) + 1 entries.
    ''' </summary>
    Public Sub SokuteisenDelete()
        ' i is reset to 0 before each LineIntSec call and indexes a while the returned values are
        ' copied. k is the segment index, and the segment-0 pass also writes through k + 1.
        Dim i, k, tempCount As Integer
        Dim Ax, Ay, Bx, By, GAx, GAy, GBx, GBy As Double
        ' valor is Object so that whatever LineIntSec returns can be walked with For Each. Each
        ' item goes through CDbl, so every item must convert to Double or the call throws.
        Dim valor As Object
        ' a has indices 0 to 3, so LineIntSec may yield at most four values before a(i) runs past
        ' the end. Only a(0) and a(1) are read, as the x and y of the candidate point. a is
        ' declared once for the whole method and is never reset between calls.
        Dim a(3) As Double
        Dim unitX, unitY As Double
        ' Sw multiplies both distance limits. The stLine5 blocks use 5000 * Sw and the stLine10
        ' blocks use 10000 * Sw.
        Dim Sw As Integer
        ' tempCount is the last index of iLineM, not the number of segments. Every block
        ' below indexes all four arrays with it.
        tempCount = UBound(Hairetsu.iLineM)
        For k = 0 To tempCount
            Ax = Hairetsu.stLine5(k).stPoint.ptX
            Ay = Hairetsu.stLine5(k).stPoint.ptY
            Bx = Hairetsu.stLine5(k).enPoint.ptX
            By = Hairetsu.stLine5(k).enPoint.ptY
            GAx = Hairetsu.iLineM(k).stPoint.ptX
            GAy = Hairetsu.iLineM(k).stPoint.ptY
            GBx = Hairetsu.iLineM(k).enPoint.ptX
            GBy = Hairetsu.iLineM(k).enPoint.ptY
        Next k

        ' With Sw = 10 the limits become 50000 for stLine5 and 100000 for stLine10, each scaled
        ' per axis by the neighbour's direction. Example: if VectortoUnit gives (0.6, 0.8), a
        ' stLine5 point may move up to 30000 in x and 40000 in y. A move beyond either bound is
        ' rejected and the point stays where it is.
        Sw = 10
        ' k must be 0 here. The segment-0 pass reads neighbour index 1 literally but writes back
        ' through k + 1, and the two agree only while k is 0.
        k = 0

        ' Segment 0 is handled outside the loop because its previous neighbour wraps to tempCount.
        ' This block does stLine5, and the block after it repeats the same steps for stLine10.
        If Hairetsu.dLoadWideM(0) > 1 Then
            ' A cleared line is never used as a neighbour later. Every neighbour adjustment first
            ' checks that the neighbour's width is 1 or less, and only wider segments are cleared.
            Hairetsu.stLine5(0).stPoint.ptX = 0
            Hairetsu.stLine5(0).stPoint.ptY = 0
            Hairetsu.stLine5(0).enPoint.ptX = 0
            Hairetsu.stLine5(0).enPoint.ptY = 0
            ' The last segment's end point is moved onto iLineM(0). When tempCount is 1, the
            ' previous and next neighbours are both segment 1. stLine5(1) then has its end moved
            ' here and its start moved in the next block, both onto the same boundary line.
            If Hairetsu.dLoadWideM(tempCount) <= 1 Then
                Ax = Hairetsu.stLine5(tempCount).stPoint.ptX
                Ay = Hairetsu.stLine5(tempCount).stPoint.ptY
                Bx = Hairetsu.stLine5(tempCount).enPoint.ptX
                By = Hairetsu.stLine5(tempCount).enPoint.ptY
                GAx = Hairetsu.iLineM(0).stPoint.ptX
                GAy = Hairetsu.iLineM(0).stPoint.ptY
                GBx = Hairetsu.iLineM(0).enPoint.ptX
                GBy = Hairetsu.iLineM(0).enPoint.ptY
                ' The limits are taken from the neighbour offset line being moved, not from the
                ' boundary line, so the allowed distance follows the direction in which that line is
                ' extended.
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                ' The case split avoids forming a slope from a zero x-difference. If both lines
                ' are non-vertical, their slopes are compared. If both are vertical, they are
                ' parallel and nothing moves. If exactly one is vertical, the two lines cross, so
                ' the point is computed without a slope test.
                If Bx - Ax <> 0 And GBx - GAx <> 0 Then
                    ' Slopes closer than 0.1 count as parallel and the end point is left in place.
                    ' Example: a neighbour from (0,0) to (10,5) has slope 0.5 and a boundary from
                    ' (0,0) to (10,5.5) has slope 0.55, a difference of 0.05, so no point is
                    ' computed. The test is on slope, not angle. Slope 0 against 0.09 (about 5
                    ' degrees apart) counts as parallel, while 20 against 20.2 (well under 1
                    ' degree apart) does not.
                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        ' Writing Bx and By back leaves the end point unchanged. Every other
                        ' no-move branch uses the same pattern.
                        Hairetsu.stLine5(tempCount).enPoint.ptX = Bx
                        Hairetsu.stLine5(tempCount).enPoint.ptY = By
                    Else
                        i = 0
                        ' LineIntSec receives the neighbour line first and the boundary line
                        ' second. The first two values it yields are copied into a(0) and a(1) as
                        ' the candidate for the neighbour's new end point.
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The candidate is compared with B, the point being moved, and is rejected
                        ' if either axis exceeds its limit. For a horizontal neighbour unitY is 0,
                        ' so the y test passes only when a(1) equals By exactly. For a vertical
                        ' neighbour the same holds for x.
                        If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(tempCount).enPoint.ptX = Bx
                            Hairetsu.stLine5(tempCount).enPoint.ptY = By
                        Else
                            Hairetsu.stLine5(tempCount).enPoint.ptX = a(0)
                            Hairetsu.stLine5(tempCount).enPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine5(tempCount).enPoint.ptX = Bx
                    Hairetsu.stLine5(tempCount).enPoint.ptY = By

                Else
                    i = 0
                    ' This copy loop has the same four-value capacity and the same reuse of a as
                    ' the one in the non-vertical branch.
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                        Hairetsu.stLine5(tempCount).enPoint.ptX = Bx
                        Hairetsu.stLine5(tempCount).enPoint.ptY = By
                    Else
                        Hairetsu.stLine5(tempCount).enPoint.ptX = a(0)
                        Hairetsu.stLine5(tempCount).enPoint.ptY = a(1)
                    End If
                End If


            End If

            ' Segment 0's next neighbour is segment 1. Index 1 is read whatever tempCount is, so
            ' dLoadWideM, stLine5 and stLine10 need an index 1 even when iLineM has a single
            ' entry.
            If Hairetsu.dLoadWideM(1) <= 1 Then
                Ax = Hairetsu.stLine5(1).stPoint.ptX
                Ay = Hairetsu.stLine5(1).stPoint.ptY
                Bx = Hairetsu.stLine5(1).enPoint.ptX
                By = Hairetsu.stLine5(1).enPoint.ptY
                GAx = Hairetsu.iLineM(0).stPoint.ptX
                GAy = Hairetsu.iLineM(0).stPoint.ptY
                GBx = Hairetsu.iLineM(0).enPoint.ptX
                GBy = Hairetsu.iLineM(0).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                    ' This is the same parallel test as above, but here the start A is kept, since
                    ' the next neighbour begins where the removed segment ends.
                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The limit is measured from A because the start point is the one that
                        ' moves. Segment 1's end B is not touched in this block.
                        If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine5(k + 1).stPoint.ptX = a(0)
                            Hairetsu.stLine5(k + 1).stPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                    Hairetsu.stLine5(k + 1).stPoint.ptY = Ay

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    ' If the candidate is rejected, segment 1 keeps its original start and may
                    ' then not meet iLineM(0).
                    If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                        Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                    Else
                        Hairetsu.stLine5(k + 1).stPoint.ptX = a(0)
                        Hairetsu.stLine5(k + 1).stPoint.ptY = a(1)
                    End If
                End If

            End If
        End If

        ' stLine10 goes through the same steps as stLine5, reading its own points but the same
        ' boundary line iLineM(0). The two offset lines are therefore trimmed independently of
        ' each other.
        If Hairetsu.dLoadWideM(0) > 1 Then
            Hairetsu.stLine10(0).stPoint.ptX = 0
            Hairetsu.stLine10(0).stPoint.ptY = 0
            Hairetsu.stLine10(0).enPoint.ptX = 0
            Hairetsu.stLine10(0).enPoint.ptY = 0
            If Hairetsu.dLoadWideM(tempCount) <= 1 Then
                Ax = Hairetsu.stLine10(tempCount).stPoint.ptX
                Ay = Hairetsu.stLine10(tempCount).stPoint.ptY
                Bx = Hairetsu.stLine10(tempCount).enPoint.ptX
                By = Hairetsu.stLine10(tempCount).enPoint.ptY
                GAx = Hairetsu.iLineM(0).stPoint.ptX
                GAy = Hairetsu.iLineM(0).stPoint.ptY
                GBx = Hairetsu.iLineM(0).enPoint.ptX
                GBy = Hairetsu.iLineM(0).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then
                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine10(tempCount).enPoint.ptX = Bx
                        Hairetsu.stLine10(tempCount).enPoint.ptY = By
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' stLine10 uses a limit of 10000 * Sw, twice that of stLine5. Example: a
                        ' neighbour along (1, 0) may have its end moved up to 100000 in x here,
                        ' against 50000 for stLine5, and only if its y value is unchanged.
                        If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(tempCount).enPoint.ptX = Bx
                            Hairetsu.stLine10(tempCount).enPoint.ptY = By
                        Else
                            Hairetsu.stLine10(tempCount).enPoint.ptX = a(0)
                            Hairetsu.stLine10(tempCount).enPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine10(tempCount).enPoint.ptX = Bx
                    Hairetsu.stLine10(tempCount).enPoint.ptY = By

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                        Hairetsu.stLine10(tempCount).enPoint.ptX = Bx
                        Hairetsu.stLine10(tempCount).enPoint.ptY = By
                    Else
                        Hairetsu.stLine10(tempCount).enPoint.ptX = a(0)
                        Hairetsu.stLine10(tempCount).enPoint.ptY = a(1)
                    End If
                End If

            End If

            ' The next-neighbour step for stLine10 mirrors the stLine5 one above, writing segment
            ' 1's start through k + 1 while k is still 0.
            If Hairetsu.dLoadWideM(1) <= 1 Then
                Ax = Hairetsu.stLine10(1).stPoint.ptX
                Ay = Hairetsu.stLine10(1).stPoint.ptY
                Bx = Hairetsu.stLine10(1).enPoint.ptX
                By = Hairetsu.stLine10(1).enPoint.ptY
                GAx = Hairetsu.iLineM(0).stPoint.ptX
                GAy = Hairetsu.iLineM(0).stPoint.ptY
                GBx = Hairetsu.iLineM(0).enPoint.ptX
                GBy = Hairetsu.iLineM(0).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The start A is the reference for the limit, as in the stLine5 version,
                        ' but with the 10000 * Sw scale.
                        If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine10(k + 1).stPoint.ptX = a(0)
                            Hairetsu.stLine10(k + 1).stPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                    Hairetsu.stLine10(k + 1).stPoint.ptY = Ay

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                        Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                    Else
                        Hairetsu.stLine10(k + 1).stPoint.ptX = a(0)
                        Hairetsu.stLine10(k + 1).stPoint.ptY = a(1)
                    End If
                End If
            End If
        End If

        ' Inner segments are visited in ascending order. The body does not run when tempCount is
        ' below 2, and then only the segment-0 and last-segment passes act. A narrow segment
        ' between two wide ones has its start moved at step k - 1 and its end moved at step k + 1,
        ' and the second step reads the start already moved by the first.
        For k = 1 To tempCount - 1
            ' Only wide segments trigger work. A narrow segment k is left for the steps of its
            ' wide neighbours to adjust.
            If Hairetsu.dLoadWideM(k) > 1 Then
                Hairetsu.stLine5(k).stPoint.ptX = 0
                Hairetsu.stLine5(k).stPoint.ptY = 0
                Hairetsu.stLine5(k).enPoint.ptX = 0
                Hairetsu.stLine5(k).enPoint.ptY = 0

                ' The previous neighbour's end point is moved to meet the boundary line of segment
                ' k, not the offset line that was just cleared.
                If Hairetsu.dLoadWideM(k - 1) <= 1 Then
                    Ax = Hairetsu.stLine5(k - 1).stPoint.ptX
                    Ay = Hairetsu.stLine5(k - 1).stPoint.ptY
                    Bx = Hairetsu.stLine5(k - 1).enPoint.ptX
                    By = Hairetsu.stLine5(k - 1).enPoint.ptY
                    GAx = Hairetsu.iLineM(k).stPoint.ptX
                    GAy = Hairetsu.iLineM(k).stPoint.ptY
                    GBx = Hairetsu.iLineM(k).enPoint.ptX
                    GBy = Hairetsu.iLineM(k).enPoint.ptY
                    ' The direction used for the limits comes from the neighbour's current points.
                    ' Those points may already have been moved by an earlier step of this loop or
                    ' by the segment-0 pass.
                    unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                    unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                    If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                        ' When the slopes differ by less than 0.1, the previous neighbour's end
                        ' point stays where it is.
                        If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                            Hairetsu.stLine5(k - 1).enPoint.ptX = Bx
                            Hairetsu.stLine5(k - 1).enPoint.ptY = By
                        Else
                            i = 0
                            For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                                a(i) = CDbl(valor)
                                i += 1
                            Next valor

                            ' A candidate too far from B along either axis is rejected. Rejection
                            ' leaves the end point unchanged rather than clearing the line.
                            If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                                Hairetsu.stLine5(k - 1).enPoint.ptX = Bx
                                Hairetsu.stLine5(k - 1).enPoint.ptY = By
                            Else
                                Hairetsu.stLine5(k - 1).enPoint.ptX = a(0)
                                Hairetsu.stLine5(k - 1).enPoint.ptY = a(1)
                            End If
                        End If

                    ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                        Hairetsu.stLine5(k - 1).enPoint.ptX = Bx
                        Hairetsu.stLine5(k - 1).enPoint.ptY = By

                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' This is the same limit from B as in the non-vertical branch, applied
                        ' after a call that had no slope test before it.
                        If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(k - 1).enPoint.ptX = Bx
                            Hairetsu.stLine5(k - 1).enPoint.ptY = By
                        Else
                            Hairetsu.stLine5(k - 1).enPoint.ptX = a(0)
                            Hairetsu.stLine5(k - 1).enPoint.ptY = a(1)
                        End If
                    End If


                End If

                ' The next neighbour's start point is moved to meet the same boundary line
                ' iLineM(k). The limit is measured from its start, A.
                If Hairetsu.dLoadWideM(k + 1) <= 1 Then
                    Ax = Hairetsu.stLine5(k + 1).stPoint.ptX
                    Ay = Hairetsu.stLine5(k + 1).stPoint.ptY
                    Bx = Hairetsu.stLine5(k + 1).enPoint.ptX
                    By = Hairetsu.stLine5(k + 1).enPoint.ptY
                    GAx = Hairetsu.iLineM(k).stPoint.ptX
                    GAy = Hairetsu.iLineM(k).stPoint.ptY
                    GBx = Hairetsu.iLineM(k).enPoint.ptX
                    GBy = Hairetsu.iLineM(k).enPoint.ptY
                    unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                    unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                    If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                        If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                            Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                        Else
                            i = 0
                            For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                                a(i) = CDbl(valor)
                                i += 1
                            Next valor

                            ' Example: if segment k + 1 has direction (0.8, 0.6), a candidate
                            ' 45000 from A in x exceeds 0.8 * 50000 = 40000 and is rejected, even
                            ' when its y offset is within 30000.
                            If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                                Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                                Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                            Else
                                Hairetsu.stLine5(k + 1).stPoint.ptX = a(0)
                                Hairetsu.stLine5(k + 1).stPoint.ptY = a(1)
                            End If
                        End If

                    ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                        Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine5(k + 1).stPoint.ptY = Ay

                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine5(k + 1).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine5(k + 1).stPoint.ptX = a(0)
                            Hairetsu.stLine5(k + 1).stPoint.ptY = a(1)
                        End If
                    End If
                End If
            End If


            ' stLine10 for segment k is handled after stLine5 for the same k, with the width test
            ' repeated. Nothing in this method changes dLoadWideM, so both offset lines of a wide
            ' segment are always cleared together.
            If Hairetsu.dLoadWideM(k) > 1 Then
                Hairetsu.stLine10(k).stPoint.ptX = 0
                Hairetsu.stLine10(k).stPoint.ptY = 0
                Hairetsu.stLine10(k).enPoint.ptX = 0
                Hairetsu.stLine10(k).enPoint.ptY = 0

                ' The previous stLine10 neighbour is moved onto iLineM(k), the same boundary line
                ' used for stLine5.
                If Hairetsu.dLoadWideM(k - 1) <= 1 Then
                    Ax = Hairetsu.stLine10(k - 1).stPoint.ptX
                    Ay = Hairetsu.stLine10(k - 1).stPoint.ptY
                    Bx = Hairetsu.stLine10(k - 1).enPoint.ptX
                    By = Hairetsu.stLine10(k - 1).enPoint.ptY
                    GAx = Hairetsu.iLineM(k).stPoint.ptX
                    GAy = Hairetsu.iLineM(k).stPoint.ptY
                    GBx = Hairetsu.iLineM(k).enPoint.ptX
                    GBy = Hairetsu.iLineM(k).enPoint.ptY
                    unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                    unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                    If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                        If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                            Hairetsu.stLine10(k - 1).enPoint.ptX = Bx
                            Hairetsu.stLine10(k - 1).enPoint.ptY = By
                        Else
                            i = 0
                            For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                                a(i) = CDbl(valor)
                                i += 1
                            Next valor

                            ' For stLine10 the limit from B is 10000 * Sw per unit of direction.
                            If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                                Hairetsu.stLine10(k - 1).enPoint.ptX = Bx
                                Hairetsu.stLine10(k - 1).enPoint.ptY = By
                            Else
                                Hairetsu.stLine10(k - 1).enPoint.ptX = a(0)
                                Hairetsu.stLine10(k - 1).enPoint.ptY = a(1)
                            End If
                        End If

                    ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                        Hairetsu.stLine10(k - 1).enPoint.ptX = Bx
                        Hairetsu.stLine10(k - 1).enPoint.ptY = By

                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' A rejected candidate leaves stLine10(k - 1) ending at its old point.
                        If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(k - 1).enPoint.ptX = Bx
                            Hairetsu.stLine10(k - 1).enPoint.ptY = By
                        Else
                            Hairetsu.stLine10(k - 1).enPoint.ptX = a(0)
                            Hairetsu.stLine10(k - 1).enPoint.ptY = a(1)
                        End If
                    End If


                End If


                ' The next stLine10 neighbour's start is moved here. Its end may be moved later,
                ' when the loop reaches k + 2 and that segment is wide.
                If Hairetsu.dLoadWideM(k + 1) <= 1 Then
                    Ax = Hairetsu.stLine10(k + 1).stPoint.ptX
                    Ay = Hairetsu.stLine10(k + 1).stPoint.ptY
                    Bx = Hairetsu.stLine10(k + 1).enPoint.ptX
                    By = Hairetsu.stLine10(k + 1).enPoint.ptY
                    GAx = Hairetsu.iLineM(k).stPoint.ptX
                    GAy = Hairetsu.iLineM(k).stPoint.ptY
                    GBx = Hairetsu.iLineM(k).enPoint.ptX
                    GBy = Hairetsu.iLineM(k).enPoint.ptY
                    unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                    unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                    If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                        If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                            Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                        Else
                            i = 0
                            For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                                a(i) = CDbl(valor)
                                i += 1
                            Next valor

                            ' The limit is measured from A, the start point being moved onto
                            ' iLineM(k).
                            If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                                Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                                Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                            Else
                                Hairetsu.stLine10(k + 1).stPoint.ptX = a(0)
                                Hairetsu.stLine10(k + 1).stPoint.ptY = a(1)
                            End If
                        End If

                    ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                        Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                        Hairetsu.stLine10(k + 1).stPoint.ptY = Ay

                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' This mirrors the non-vertical case: if the candidate is out of range,
                        ' the start is written back unchanged.
                        If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(k + 1).stPoint.ptX = Ax
                            Hairetsu.stLine10(k + 1).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine10(k + 1).stPoint.ptX = a(0)
                            Hairetsu.stLine10(k + 1).stPoint.ptY = a(1)
                        End If
                    End If
                End If
            End If
        Next k

        k = tempCount
        ' The last segment gets its own pass because its next neighbour wraps to segment 0. The
        ' pass reads index tempCount - 1, so it expects iLineM to have at least two entries
        ' whenever the last segment is wide.
        If Hairetsu.dLoadWideM(tempCount) > 1 Then
            Hairetsu.stLine5(tempCount).stPoint.ptX = 0
            Hairetsu.stLine5(tempCount).stPoint.ptY = 0
            Hairetsu.stLine5(tempCount).enPoint.ptX = 0
            Hairetsu.stLine5(tempCount).enPoint.ptY = 0
            ' With tempCount = 1, both neighbours of the last segment are segment 0. Segment 0
            ' then has its end moved here and its start moved in the block below, both onto
            ' iLineM(1).
            If Hairetsu.dLoadWideM(tempCount - 1) <= 1 Then
                Ax = Hairetsu.stLine5(tempCount - 1).stPoint.ptX
                Ay = Hairetsu.stLine5(tempCount - 1).stPoint.ptY
                Bx = Hairetsu.stLine5(tempCount - 1).enPoint.ptX
                By = Hairetsu.stLine5(tempCount - 1).enPoint.ptY
                GAx = Hairetsu.iLineM(tempCount).stPoint.ptX
                GAy = Hairetsu.iLineM(tempCount).stPoint.ptY
                GBx = Hairetsu.iLineM(tempCount).enPoint.ptX
                GBy = Hairetsu.iLineM(tempCount).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then
                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptX = Bx
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptY = By
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The end point of segment tempCount - 1 is the one moved, so the limit is
                        ' measured from B.
                        If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(tempCount - 1).enPoint.ptX = Bx
                            Hairetsu.stLine5(tempCount - 1).enPoint.ptY = By
                        Else
                            Hairetsu.stLine5(tempCount - 1).enPoint.ptX = a(0)
                            Hairetsu.stLine5(tempCount - 1).enPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine5(tempCount - 1).enPoint.ptX = Bx
                    Hairetsu.stLine5(tempCount - 1).enPoint.ptY = By

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    ' An out-of-range candidate keeps the previous neighbour's end where it was.
                    If Math.Abs(a(0) - Bx) > unitX * 5000 * Sw Or Math.Abs(a(1) - By) > unitY * 5000 * Sw Then
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptX = Bx
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptY = By
                    Else
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptX = a(0)
                        Hairetsu.stLine5(tempCount - 1).enPoint.ptY = a(1)
                    End If
                End If


            End If

            ' Segment 0's start is adjusted here against the last boundary line, after the segment-0
            ' block has already run. If segment 0 is wide, it was cleared earlier and this check
            ' skips it.
            If Hairetsu.dLoadWideM(0) <= 1 Then
                ' stLine5(0)'s end may already have been moved onto iLineM(1) during the loop's
                ' first step. The direction used for the limits therefore comes from those current
                ' points.
                Ax = Hairetsu.stLine5(0).stPoint.ptX
                Ay = Hairetsu.stLine5(0).stPoint.ptY
                Bx = Hairetsu.stLine5(0).enPoint.ptX
                By = Hairetsu.stLine5(0).enPoint.ptY
                GAx = Hairetsu.iLineM(tempCount).stPoint.ptX
                GAy = Hairetsu.iLineM(tempCount).stPoint.ptY
                GBx = Hairetsu.iLineM(tempCount).enPoint.ptX
                GBy = Hairetsu.iLineM(tempCount).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine5(0).stPoint.ptX = Ax
                        Hairetsu.stLine5(0).stPoint.ptY = Ay
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The limit is taken from segment 0's start A, the point being moved onto
                        ' the last boundary line.
                        If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                            Hairetsu.stLine5(0).stPoint.ptX = Ax
                            Hairetsu.stLine5(0).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine5(0).stPoint.ptX = a(0)
                            Hairetsu.stLine5(0).stPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine5(0).stPoint.ptX = Ax
                    Hairetsu.stLine5(0).stPoint.ptY = Ay

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    ' If the candidate fails the limit, segment 0 keeps its current start.
                    If Math.Abs(a(0) - Ax) > unitX * 5000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 5000 * Sw Then
                        Hairetsu.stLine5(0).stPoint.ptX = Ax
                        Hairetsu.stLine5(0).stPoint.ptY = Ay
                    Else
                        Hairetsu.stLine5(0).stPoint.ptX = a(0)
                        Hairetsu.stLine5(0).stPoint.ptY = a(1)
                    End If
                End If
            End If
        End If

        ' The last-segment pass for stLine10 repeats the stLine5 steps with the 10000 * Sw limit.
        If Hairetsu.dLoadWideM(tempCount) > 1 Then
            Hairetsu.stLine10(tempCount).stPoint.ptX = 0
            Hairetsu.stLine10(tempCount).stPoint.ptY = 0
            Hairetsu.stLine10(tempCount).enPoint.ptX = 0
            Hairetsu.stLine10(tempCount).enPoint.ptY = 0
            ' The previous stLine10 neighbour, segment tempCount - 1, is adjusted only if it is
            ' narrow, and so was not cleared.
            If Hairetsu.dLoadWideM(tempCount - 1) <= 1 Then
                Ax = Hairetsu.stLine10(tempCount - 1).stPoint.ptX
                Ay = Hairetsu.stLine10(tempCount - 1).stPoint.ptY
                Bx = Hairetsu.stLine10(tempCount - 1).enPoint.ptX
                By = Hairetsu.stLine10(tempCount - 1).enPoint.ptY
                GAx = Hairetsu.iLineM(tempCount).stPoint.ptX
                GAy = Hairetsu.iLineM(tempCount).stPoint.ptY
                GBx = Hairetsu.iLineM(tempCount).enPoint.ptX
                GBy = Hairetsu.iLineM(tempCount).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then
                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptX = Bx
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptY = By
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' The limit is measured from B, the end of segment tempCount - 1, at the
                        ' stLine10 scale.
                        If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(tempCount - 1).enPoint.ptX = Bx
                            Hairetsu.stLine10(tempCount - 1).enPoint.ptY = By
                        Else
                            Hairetsu.stLine10(tempCount - 1).enPoint.ptX = a(0)
                            Hairetsu.stLine10(tempCount - 1).enPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine10(tempCount - 1).enPoint.ptX = Bx
                    Hairetsu.stLine10(tempCount - 1).enPoint.ptY = By

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    ' This is the same rejection rule in the branch where exactly one line is
                    ' vertical.
                    If Math.Abs(a(0) - Bx) > unitX * 10000 * Sw Or Math.Abs(a(1) - By) > unitY * 10000 * Sw Then
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptX = Bx
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptY = By
                    Else
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptX = a(0)
                        Hairetsu.stLine10(tempCount - 1).enPoint.ptY = a(1)
                    End If
                End If


            End If

            ' The stLine10 wrap to segment 0: its start is moved to meet the last boundary line,
            ' iLineM(tempCount).
            If Hairetsu.dLoadWideM(0) <= 1 Then
                ' Segment 0's stLine10 start is the last point adjusted in the method, after every
                ' other change to stLine10.
                Ax = Hairetsu.stLine10(0).stPoint.ptX
                Ay = Hairetsu.stLine10(0).stPoint.ptY
                Bx = Hairetsu.stLine10(0).enPoint.ptX
                By = Hairetsu.stLine10(0).enPoint.ptY
                GAx = Hairetsu.iLineM(tempCount).stPoint.ptX
                GAy = Hairetsu.iLineM(tempCount).stPoint.ptY
                GBx = Hairetsu.iLineM(tempCount).enPoint.ptX
                GBy = Hairetsu.iLineM(tempCount).enPoint.ptY
                unitX = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).X)
                unitY = Math.Abs(VectortoUnit(AxistoVector(Ax, Ay, Bx, By)).Y)

                If Bx - Ax <> 0 And GBx - GAx <> 0 Then

                    If Math.Abs((By - Ay) / (Bx - Ax) - (GBy - GAy) / (GBx - GAx)) < 0.1 Then
                        Hairetsu.stLine10(0).stPoint.ptX = Ax
                        Hairetsu.stLine10(0).stPoint.ptY = Ay
                    Else
                        i = 0
                        For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                            a(i) = CDbl(valor)
                            i += 1
                        Next valor

                        ' A rejected candidate leaves segment 0's start where it was. The line is
                        ' neither cleared nor shortened.
                        If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                            Hairetsu.stLine10(0).stPoint.ptX = Ax
                            Hairetsu.stLine10(0).stPoint.ptY = Ay
                        Else
                            Hairetsu.stLine10(0).stPoint.ptX = a(0)
                            Hairetsu.stLine10(0).stPoint.ptY = a(1)
                        End If
                    End If

                ElseIf Bx - Ax = 0 And GBx - GAx = 0 Then
                    Hairetsu.stLine10(0).stPoint.ptX = Ax
                    Hairetsu.stLine10(0).stPoint.ptY = Ay

                Else
                    i = 0
                    For Each valor In Hairetsu.MyCal.LineIntSec(Ax, Ay, Bx, By, GAx, GAy, GBx, GBy)
                        a(i) = CDbl(valor)
                        i += 1
                    Next valor

                    ' This is the same limit from A, applied when exactly one of the two lines is
                    ' vertical.
                    If Math.Abs(a(0) - Ax) > unitX * 10000 * Sw Or Math.Abs(a(1) - Ay) > unitY * 10000 * Sw Then
                        Hairetsu.stLine10(0).stPoint.ptX = Ax
                        Hairetsu.stLine10(0).stPoint.ptY = Ay
                    Else
                        Hairetsu.stLine10(0).stPoint.ptX = a(0)
                        Hairetsu.stLine10(0).stPoint.ptY = a(1)
                    End If
                End If
            End If
        End If
    End Sub
End Class
