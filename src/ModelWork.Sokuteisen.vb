' Builds two offset outlines around a closed chain of segments and keeps the start rotation whose
' outlines enclose the most area. It first walks stLineC2, carrying iLine2 and dLoadWide2
' alongside. At each segment it cuts at the nearest crossing with a later segment and drops the
' segments in between, which gives stLine2, iLine3 and dLoadWide3. For each even start shift it
' rotates that chain into stLineM, iLineM and dLoadWideM and passes it to LinetoPoly for stPoly.
' It then moves every segment through MyCal.VecParaMoveLeft by 5000 into stLine5 and by 10000 into
' stLine10, and reshapes each outline where its segments meet or overlap. The sum of the two
' AreaCal results picks which rotation is written back to stLineM, dLoadWideM, iLineM, stLine5 and
' stLine10, so stLineC2, iLine2 and dLoadWide2 must be filled before the call, the last two with
' at least as many entries as stLineC2.
Partial Public Class ModelWork
    Sub Sokuteisen()
        Dim i, D, e, g As Integer
        ' Scratch coordinates: sx21, sy21, sx22 and sy22 hold the kept crossing point during
        ' trimming and are reused later for angle limits.
        Dim sx21 As Double
        Dim sy21 As Double
        Dim sx22 As Double
        Dim sy22 As Double
        Dim sx1 As Double
        Dim sy1 As Double
        Dim sx2 As Double
        Dim sy2 As Double
        Dim sy4 As Double
        Dim sx4 As Double
        Dim cx3 As Double
        Dim cy3 As Double
        Dim cx4 As Double
        Dim cy4 As Double
        Dim jx1 As Double
        Dim jx2 As Double

        ' X takes each value yielded by the MyCal calls in the For Each loops, and CDbl turns it
        ' into a Double.
        Dim X As Object
        ' resLine has four slots, 0 to 3, and each MyCal result is copied into it in order from
        ' slot 0, so a call yielding more than four values raises IndexOutOfRangeException.
        Dim resLine(3) As Double
        Dim n As Integer

        Dim ii0 As Integer

        Dim cw As Single
        Dim CRno As Integer

        Dim sx11, sx12, sy11, sy12 As Double
        Dim sx111, sx121, sy111, sy121 As Double
        Dim kk As Integer

        Dim cx31, cx32, cy31, cy32 As Double
        Dim cx311, cy311 As Double
        Dim kk2 As Integer

        ' liNoCL counts source segments consumed by the trimming walk; liNoCL00 is the rotation
        ' pass counter.
        Dim liNoCL, liNoCL00 As Integer

        ' cwW is the candidate index of the latest overlap hit in the current outline, cwW2 the
        ' value it had after the previous D, and cwW3 how much the candidate range of the next D
        ' is shortened.
        Dim cwW, cwW2, cwW3 As Integer
        Dim hitNo1, hitNo2, hitNo3, hitNo4 As Integer
        Dim iCc As Integer

        Dim S1010, S55and1010 As Double
        ' Smax2and2 is the best area sum so far. Starting at 1 means a rotation is kept only if
        ' its two outlines together exceed 1. If none does, the local copies are never allocated
        ' and the outputs end up as Nothing.
        Dim Smax2and2 As Double = 1

        ' g is the last index of stLineC2, so the chain has g + 1 segments.
        g = UBound(stLineC2)
        ' kk is the llineC index where the trimming walk starts and stays 0 there; later it is
        ' reused as a slot counter for rotations and MyCal results.
        kk = 0

        ' These locals hold copies of the best rotation found and stay Nothing until a rotation
        ' passes the area test.
        Dim stLineM5() As Line
        Dim dLoadWideM5() As Integer
        Dim iLineM5() As Line
        Dim Line5() As Line
        Dim Line10() As Line
        ' llineC gets runs of stLineC2 back to back: indices 0 to g map to 0 to g, g + 1 to 2g map
        ' to 0 to g - 1, and 2g + 1 to 3g + 1 map to 0 to g. Example g = 3: ten entries holding
        ' 0,1,2,3, 0,1,2, 0,1,2,3. The walk writes moved start points into it so later searches
        ' see them.
        Dim llineC(g * 3 + 1) As Line
        ' stLine2 receives the trimmed chain and is sized for the case where no segment is cut.
        Dim stLine2(g) As Line

        ' iLine3 and dLoadWide3 are class-level and stay parallel to stLine2: entry e of each
        ' comes from the same source index.
        ReDim iLine3(g)
        ReDim dLoadWide3(g)

        For i = 0 To g Step 1
            llineC(i).stPoint.ptX = stLineC2(i).stPoint.ptX
            llineC(i).stPoint.ptY = stLineC2(i).stPoint.ptY
            llineC(i).enPoint.ptX = stLineC2(i).enPoint.ptX
            llineC(i).enPoint.ptY = stLineC2(i).enPoint.ptY

        Next i
        For i = g + 1 To g * 2 Step 1
            llineC(i).stPoint.ptX = stLineC2(i - g - 1).stPoint.ptX
            llineC(i).stPoint.ptY = stLineC2(i - g - 1).stPoint.ptY
            llineC(i).enPoint.ptX = stLineC2(i - g - 1).enPoint.ptX
            llineC(i).enPoint.ptY = stLineC2(i - g - 1).enPoint.ptY
        Next i
        For i = g * 2 + 1 To g * 3 + 1 Step 1
            llineC(i).stPoint.ptX = stLineC2(i - g * 2 - 1).stPoint.ptX
            llineC(i).stPoint.ptY = stLineC2(i - g * 2 - 1).stPoint.ptY
            llineC(i).enPoint.ptX = stLineC2(i - g * 2 - 1).enPoint.ptX
            llineC(i).enPoint.ptY = stLineC2(i - g * 2 - 1).enPoint.ptY
        Next i
        ' i indexes llineC for the segment being emitted. Because i and liNoCL both start at 0 and
        ' grow by kk2 together, they stay equal throughout the walk.
        i = kk
        liNoCL = 0
        ' Each pass emits one segment into slot e. The exit happens before anything is written,
        ' once i passes kk + g. So after the loop, e is the number of segments emitted, whether
        ' the loop ended by Exit For or by running to g + 1.
        For e = 0 To g

            If i > kk + g Then
                Exit For
            End If
            kk2 = 0
            ' The tested segment runs from the start held in llineC, which an earlier crossing may
            ' have moved, to the end held in stLineC2(i).
            sx1 = llineC(i).stPoint.ptX
            sy1 = llineC(i).stPoint.ptY
            sx2 = stLineC2(i).enPoint.ptX
            sy2 = stLineC2(i).enPoint.ptY
            ' The segment is copied before any cut, so its start stays as found; only its end is
            ' changed below.
            stLine2(e) = llineC(i)
            ' The parallel data comes from source index i, so dropped segments take their iLine2
            ' and dLoadWide2 entries with them.
            iLine3(e) = iLine2(i)
            dLoadWide3(e) = dLoadWide2(i)

            ' ii0 counts crossings found for this segment; only the first one and any nearer one
            ' replace the kept point.
            ii0 = 0
            ' kk2 is how far i advances: 1 when no crossing is found, otherwise the offset of the
            ' crossed segment.
            kk2 = 1
            ' D starts past i + 1, the neighbour that shares an end point. Since i equals liNoCL,
            ' the upper bound is always g - 1, so the search reaches later segments up to the
            ' second-to-last and never wraps. For g = 5 and i = 0 it tests 2 to 4; for i = 3 it
            ' tests none.
            For D = i + 2 To i + g - 1 - liNoCL
                sx11 = llineC(D).stPoint.ptX
                sy11 = llineC(D).stPoint.ptY
                sx12 = llineC(D).enPoint.ptX
                sy12 = llineC(D).enPoint.ptY


                n = 0
                ' JdgLineIntSec gates the call, so LineIntSec's values are read only for a pair it
                ' accepts; the first two values are taken as the crossing point.
                If MyCal.JdgLineIntSec(sx1, sy1, sx2, sy2, sx11, sy11, sx12, sy12) Then
                    For Each X In MyCal.LineIntSec(sx1, sy1, sx2, sy2, sx11, sy11, sx12, sy12)
                        resLine(n) = CDbl(X)
                        n = n + 1
                    Next
                    ii0 = ii0 + 1
                    ' The first crossing is kept as found, and kk2 records how far ahead in llineC
                    ' its segment lies.
                    If ii0 = 1 Then
                        sx21 = resLine(0)
                        sy21 = resLine(1)
                        kk2 = D - i
                    Else
                        ' Squared distances from the segment start are compared, so the crossing
                        ' nearest the start wins and an equal distance keeps the earlier one.
                        ' Example: start (0,0) with crossings at (3,4) and then (1,1): 2 < 25, so
                        ' (1,1) and its D are kept.
                        If (sx1 - resLine(0)) ^ 2 + (sy1 - resLine(1)) ^ 2 < (sx1 - sx21) ^ 2 + (sy1 - sy21) ^ 2 Then
                            sx21 = resLine(0)
                            sy21 = resLine(1)
                            kk2 = D - i
                        End If
                    End If
                End If
            Next
            ' With no crossing, the segment is kept whole and i moves to the next one.
            If ii0 > 0 Then

                stLine2(e).enPoint.ptX = sx21 '交点1にPtを登録する＊＊＊＊＊
                stLine2(e).enPoint.ptY = sy21
                ' The target segment is recorded, and seen by later searches, as starting at the
                ' crossing, not at its old start.
                llineC(kk2 + i).stPoint.ptX = sx21
                llineC(kk2 + i).stPoint.ptY = sy21
            End If

            ' Advancing i and liNoCL by kk2 drops the segments in between. Example: if segment 0
            ' is cut at segment 3, kk2 = 3. The output holds segment 0 and then segment 3, which
            ' starts at the crossing. Segments 1 and 2 are gone, along with their iLine2 and
            ' dLoadWide2 entries.
            i = i + kk2
            liNoCL = liNoCL + kk2
        Next


        ' Shrinks the three parallel arrays to the e segments emitted; Preserve keeps their
        ' contents.
        ReDim Preserve stLine2(e - 1)
        ReDim Preserve iLine3(e - 1)
        ReDim Preserve dLoadWide3(e - 1)

        ' From here on, g is the last index of the trimmed chain.
        g = UBound(stLine2)

        ' stLineM, iLineM and dLoadWideM are class-level and are refilled on every rotation pass
        ' below.
        ReDim stLineM(g)

        ReDim iLineM(g)
        ReDim dLoadWideM(g)

        ' gGMIN is the last rotation pass. g / 2 is a Double, and assigning it to an Integer
        ' rounds half to even: g = 5 gives 2, g = 6 gives 3 and g = 7 gives 4. Chains with g of 2
        ' or less get only pass 0.
        Dim gGMIN As Integer
        If g > 2 Then
            gGMIN = g / 2
        Else
            gGMIN = 0
        End If
        ' Each pass starts the chain at stLine2(2 * liNoCL00), builds both outlines for that
        ' order, and keeps the result if its area sum is the best so far.
        For liNoCL00 = 0 To gGMIN Step 1
            Dim diNO As Integer
            diNO = liNoCL00 * 2
            ' kk is the output slot, reset for each rotation.
            kk = 0
            ' Output slot kk takes source i + diNO, wrapping past g to i + diNO - g - 1. Example g
            ' = 5, diNO = 2: slots 0 to 3 take 2 to 5, slot 4 takes 0 and slot 5 takes 1. When
            ' diNO exceeds g, as with g = 7 and diNO = 8, every slot takes source i and the order
            ' is unrotated.
            For i = 0 To g Step 1
                If i + diNO <= g Then
                    stLineM(kk).stPoint.ptX = stLine2(i + diNO).stPoint.ptX
                    stLineM(kk).stPoint.ptY = stLine2(i + diNO).stPoint.ptY
                    stLineM(kk).enPoint.ptX = stLine2(i + diNO).enPoint.ptX
                    stLineM(kk).enPoint.ptY = stLine2(i + diNO).enPoint.ptY

                    iLineM(kk).stPoint.ptX = iLine3(i + diNO).stPoint.ptX
                    iLineM(kk).stPoint.ptY = iLine3(i + diNO).stPoint.ptY
                    iLineM(kk).enPoint.ptX = iLine3(i + diNO).enPoint.ptX
                    iLineM(kk).enPoint.ptY = iLine3(i + diNO).enPoint.ptY

                    dLoadWideM(kk) = dLoadWide3(i + diNO)

                Else
                    stLineM(kk).stPoint.ptX = stLine2(i - g + diNO - 1).stPoint.ptX
                    stLineM(kk).stPoint.ptY = stLine2(i - g + diNO - 1).stPoint.ptY
                    stLineM(kk).enPoint.ptX = stLine2(i - g + diNO - 1).enPoint.ptX
                    stLineM(kk).enPoint.ptY = stLine2(i - g + diNO - 1).enPoint.ptY

                    iLineM(kk).stPoint.ptX = iLine3(i - g + diNO - 1).stPoint.ptX
                    iLineM(kk).stPoint.ptY = iLine3(i - g + diNO - 1).stPoint.ptY
                    iLineM(kk).enPoint.ptX = iLine3(i - g + diNO - 1).enPoint.ptX
                    iLineM(kk).enPoint.ptY = iLine3(i - g + diNO - 1).enPoint.ptY

                    dLoadWideM(kk) = dLoadWide3(i - g + diNO - 1)
                End If

                kk = kk + 1
            Next

            ' kk ends at g + 1, so these keep their full size, and g is recomputed without
            ' changing.
            ReDim Preserve stLineM(kk - 1)
            ReDim Preserve iLineM(kk - 1)
            ReDim Preserve dLoadWideM(kk - 1)

            g = UBound(stLineM)

            ' llineM holds two aligned copies of stLineM, so llineM(k) is stLineM(k mod (g + 1))
            ' for any candidate index up to 2g + 1; a new array is made on every pass.
            Dim llineM(g * 2 + 1) As Line

            For i = 0 To g Step 1
                llineM(i).stPoint.ptX = stLineM(i).stPoint.ptX
                llineM(i).stPoint.ptY = stLineM(i).stPoint.ptY
                llineM(i).enPoint.ptX = stLineM(i).enPoint.ptX
                llineM(i).enPoint.ptY = stLineM(i).enPoint.ptY

            Next i
            For i = g + 1 To g * 2 + 1 Step 1
                llineM(i).stPoint.ptX = stLineM(i - g - 1).stPoint.ptX
                llineM(i).stPoint.ptY = stLineM(i - g - 1).stPoint.ptY
                llineM(i).enPoint.ptX = stLineM(i - g - 1).enPoint.ptX
                llineM(i).enPoint.ptY = stLineM(i - g - 1).enPoint.ptY

            Next i


            ' stPoly is class-level and is passed to LinetoPoly with the rotated chain. Below,
            ' stPoly(k).inAngle is read as the corner where segment k - 1 meets segment k, and
            ' stPoly(0) as the corner between segment g and segment 0.
            ReDim stPoly(g)

            LinetoPoly(stLineM, stPoly)
            ' cw is the distance for the first outline; the same value goes to the overlap tests
            ' as a radius argument.
            cw = 5000
            g = UBound(stLineM)
            ' stLine5 is class-level and gets one moved segment for each stLineM segment.
            ReDim stLine5(g)


            For i = 0 To g
                sx11 = stLineM(i).stPoint.ptX
                sy11 = stLineM(i).stPoint.ptY
                sx12 = stLineM(i).enPoint.ptX
                sy12 = stLineM(i).enPoint.ptY
                n = 0
                ' VecParaMoveLeft yields four values, read as start x, start y, end x and end y of
                ' the moved copy.
                For Each X In MyCal.VecParaMoveLeft(sx11, sy11, sx12, sy12, cw)
                    resLine(n) = CDbl(X)
                    n = n + 1
                Next
                stLine5(i).stPoint.ptX = resLine(0)
                stLine5(i).stPoint.ptY = resLine(1)
                stLine5(i).enPoint.ptX = resLine(2)
                stLine5(i).enPoint.ptY = resLine(3)
            Next i

            g = UBound(stLine5)
            ' Neighbouring moved segments are joined only where inAngle is at least PI. LineIntSec
            ' is called first, but its values are used only if JdgLineIntSecS accepts the pair.
            ' Then segment i ends at the first two values and segment i + 1 starts at the last
            ' two. Corners below PI are left as they are here.
            For i = 0 To g - 1
                sx11 = stLine5(i).stPoint.ptX
                sy11 = stLine5(i).stPoint.ptY
                sx12 = stLine5(i).enPoint.ptX
                sy12 = stLine5(i).enPoint.ptY
                If stPoly(i + 1).inAngle >= PI Then
                    sx111 = stLine5(i + 1).stPoint.ptX
                    sy111 = stLine5(i + 1).stPoint.ptY
                    sx121 = stLine5(i + 1).enPoint.ptX
                    sy121 = stLine5(i + 1).enPoint.ptY
                    n = 0
                    For Each X In MyCal.LineIntSec(sx11, sy11, sx12, sy12, sx111, sy111, sx121, sy121)
                        resLine(n) = CDbl(X)
                        n = n + 1
                    Next
                    If MyCal.JdgLineIntSecS(sx11, sy11, sx12, sy12, sx111, sy111, sx121, sy121) = True Then
                        stLine5(i).enPoint.ptX = resLine(0)
                        stLine5(i).enPoint.ptY = resLine(1)
                        stLine5(i + 1).stPoint.ptX = resLine(2)
                        stLine5(i + 1).stPoint.ptY = resLine(3)

                    End If
                End If
            Next i
            ' The closing corner, between segment g and segment 0, is handled the same way using
            ' stPoly(0).
            i = g
            sx11 = stLine5(g).stPoint.ptX
            sy11 = stLine5(g).stPoint.ptY
            sx12 = stLine5(g).enPoint.ptX
            sy12 = stLine5(g).enPoint.ptY
            sx21 = stLine5(0).stPoint.ptX
            sy21 = stLine5(0).stPoint.ptY
            sx22 = stLine5(0).enPoint.ptX
            sy22 = stLine5(0).enPoint.ptY
            If stPoly(0).inAngle >= PI Then
                n = 0
                For Each X In MyCal.LineIntSec(sx11, sy11, sx12, sy12, sx21, sy21, sx22, sy22)
                    resLine(n) = CDbl(X)
                    n = n + 1
                Next
                If MyCal.JdgLineIntSecS(sx11, sy11, sx12, sy12, sx21, sy21, sx22, sy22) = True Then
                    stLine5(g).enPoint.ptX = resLine(0)
                    stLine5(g).enPoint.ptY = resLine(1)
                    stLine5(0).stPoint.ptX = resLine(2)
                    stLine5(0).stPoint.ptY = resLine(3)
                End If
            End If

            ' g is still the last index, now of stLine5.
            g = UBound(stLine5)

            ' llineC now holds two aligned copies of stLine5, taken before the overlap loop, so
            ' edits the loop makes to stLine5 are not seen through llineC.
            ReDim llineC(g * 2 + 1)
            For i = 0 To g Step 1
                llineC(i).stPoint.ptX = stLine5(i).stPoint.ptX
                llineC(i).stPoint.ptY = stLine5(i).stPoint.ptY
                llineC(i).enPoint.ptX = stLine5(i).enPoint.ptX
                llineC(i).enPoint.ptY = stLine5(i).enPoint.ptY

            Next i
            For i = g + 1 To g * 2 + 1 Step 1
                llineC(i).stPoint.ptX = stLine5(i - g - 1).stPoint.ptX
                llineC(i).stPoint.ptY = stLine5(i - g - 1).stPoint.ptY
                llineC(i).enPoint.ptX = stLine5(i - g - 1).enPoint.ptX
                llineC(i).enPoint.ptY = stLine5(i - g - 1).enPoint.ptY
            Next i

            ' cwWMIN is the extent below which a segment counts as level on one axis when testing
            ' whether a point lies on it.
            Dim cwWMIN As Double
            cwWMIN = 0.001
            ' cwW starts at -1 so that D = 1 passes the first check.
            cwW = -1
            cwW2 = 0
            cwW3 = 0

            ' D starts at 1 because segment D - 1 is read. Candidates e run from D + 2, skipping
            ' the direct neighbour, up to D + g - cwW3, indexing the doubled llineC and llineM.
            ' Since D is at most g, e reaches at most 2g.
            For D = 1 To g Step 1
                ' Segments before cwW were overwritten by the last hit and are not searched from.
                If D >= cwW Then
                    For e = D + 2 To D + g - cwW3 'llineCの端部をcwW3したのは、場合によって、交点が複数となり、後段の自由端処理に不具合がでるから
                        CRno = 0
                        ' All points are shifted so the original vertex stLineM(D).stPoint is the
                        ' origin. s1 is the end of moved segment D - 1, and s2 and s4 are the ends
                        ' of moved segment D. c311 and c31 are the ends of moved candidate e - 1,
                        ' c32 and c4 the ends of moved candidate e, and c3 the original vertex at
                        ' the start of e.
                        sx1 = stLine5(D - 1).enPoint.ptX - stLineM(D).stPoint.ptX
                        sy1 = stLine5(D - 1).enPoint.ptY - stLineM(D).stPoint.ptY
                        sx2 = stLine5(D).stPoint.ptX - stLineM(D).stPoint.ptX
                        sy2 = stLine5(D).stPoint.ptY - stLineM(D).stPoint.ptY

                        sx4 = stLine5(D).enPoint.ptX - stLineM(D).stPoint.ptX
                        sy4 = stLine5(D).enPoint.ptY - stLineM(D).stPoint.ptY
                        cx31 = llineC(e - 1).enPoint.ptX - stLineM(D).stPoint.ptX
                        cy31 = llineC(e - 1).enPoint.ptY - stLineM(D).stPoint.ptY
                        cx311 = llineC(e - 1).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy311 = llineC(e - 1).stPoint.ptY - stLineM(D).stPoint.ptY

                        cx32 = llineC(e).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy32 = llineC(e).stPoint.ptY - stLineM(D).stPoint.ptY
                        cx3 = llineM(e).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy3 = llineM(e).stPoint.ptY - stLineM(D).stPoint.ptY

                        cx4 = llineC(e).enPoint.ptX - stLineM(D).stPoint.ptX
                        cy4 = llineC(e).enPoint.ptY - stLineM(D).stPoint.ptY
                        ' First test, arc against arc, runs only when the two vertices are closer
                        ' than 2 * cw, which is 10000 for cw = 5000.
                        If Math.Sqrt(cx3 ^ 2 + cy3 ^ 2) < cw * 2 Then
                            kk = 0
                            ' ArcIntSec gets the ends s1 and s2 about the origin, the ends c31 and
                            ' c32 about c3, cw twice, and c3; cy3 * 1.0# leaves cy3 unchanged. The
                            ' first two values are tested about the origin, the last two about c3.
                            For Each X In MyCal.ArcIntSec(sx1, sy1, sx2, sy2, cx31, cy31, cx32, cy32, cw, cw, cx3, cy3 * 1.0#)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            ' Each allowed angle range runs upward from the angle of the second
                            ' end to that of the first, with 2 * PI added when the first is
                            ' smaller. Example: sx22 = 5.9 and sx21 = 0.3 give the range 5.9 to
                            ' 6.583.
                            sx21 = MyCal.SegAngfrmOrgn(0, 0, sx1, sy1)
                            sx22 = MyCal.SegAngfrmOrgn(0, 0, sx2, sy2)
                            If sx21 < sx22 Then
                                sx21 = sx21 + PI * 2
                            End If
                            sy21 = MyCal.SegAngfrmOrgn(cx3, cy3, cx31, cy31)
                            sy22 = MyCal.SegAngfrmOrgn(cx3, cy3, cx32, cy32)
                            If sy21 < sy22 Then
                                sy21 = sy21 + PI * 2
                            End If
                            ' jx1 and jx2 are the angles of the two returned points about their
                            ' own centres.
                            jx1 = MyCal.SegAngfrmOrgn(0, 0, resLine(0), resLine(1))
                            jx2 = MyCal.SegAngfrmOrgn(cx3, cy3, resLine(2), resLine(3))
                            hitNo1 = 0
                            ' Ranges whose two end angles JdgSameAngle treats as equal are
                            ' skipped.
                            If MyCal.JdgSameAngle(sx22, sx21) = False And MyCal.JdgSameAngle(sy22, sy21) = False Then
                                ' Testing both jx and jx + 2 * PI accepts angles in a range that
                                ' crosses zero: with the range 5.9 to 6.583, jx1 = 0.1 passes as
                                ' 6.383. The product test rejects a point with either relative
                                ' coordinate exactly 0.
                                If ((jx1 >= sx22 And jx1 <= sx21) Or (jx1 + PI * 2 >= sx22 And jx1 + PI * 2 <= sx21)) And ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And resLine(0) * resLine(1) <> 0 Then
                                    hitNo1 = e
                                    ' On a hit, segment D becomes the piece between the two
                                    ' returned points. Every segment strictly between D and e,
                                    ' wrapped by subtracting g + 1 past g, is collapsed onto the
                                    ' same piece. Example g = 5, D = 4, e = 7: segments 5 and 0
                                    ' are overwritten.
                                    stLine5(D).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine5(D).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine5(D).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine5(D).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                    For iCc = D + 1 To hitNo1 - 1
                                        If iCc <= g Then
                                            stLine5(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                            stLine5(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                            stLine5(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                            stLine5(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                        Else
                                            stLine5(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                            stLine5(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                            stLine5(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                            stLine5(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                        End If

                                    Next iCc
                                    ' cwW makes the D loop skip ahead to e, and CRno stops the
                                    ' other tests for this candidate. The e loop still goes on, so
                                    ' a later candidate can overwrite these values and cwW.
                                    cwW = hitNo1
                                    CRno = 1
                                End If
                            End If
                        End If

                        ' Second test, only at corners with inAngle below PI: the turn at the
                        ' origin between s1 and s2 against the straight moved segment e - 1 from
                        ' c311 to c31. The first two values are tested by angle, the last two by
                        ' position along the segment.
                        If CRno < 1 And stPoly(D).inAngle < PI Then
                            kk = 0
                            For Each X In MyCal.ArcSegIntSec(sx1, sy1, sx2, sy2, cx311, cy311, cx31, cy31, cw)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            ' Same angle range about the origin as in the first test.
                            sx21 = MyCal.SegAngfrmOrgn(0, 0, sx1, sy1)
                            sx22 = MyCal.SegAngfrmOrgn(0, 0, sx2, sy2)
                            If sx21 < sx22 Then
                                sx21 = sx21 + PI * 2
                            End If
                            jx2 = MyCal.SegAngfrmOrgn(0, 0, resLine(0), resLine(1))
                            hitNo2 = 0
                            ' A first point at the origin is not taken as a hit.
                            If resLine(0) <> 0 Or resLine(1) <> 0 Then
                                ' Position along segment e - 1 is t = (value - start) / (end -
                                ' start) per axis and must lie in 0 to 1. Both axes are checked
                                ' when both extents are non-zero, however small; only x when the y
                                ' extent is below cwWMIN; only y when the x extent is. Example:
                                ' from (0,0) to (10,0), t = x / 10, so x = 4 gives 0.4.
                                If cx31 - cx311 <> 0 And cy31 - cy311 <> 0 Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(2) - cx311) / (cx31 - cx311) >= 0 And (resLine(2) - cx311) / (cx31 - cx311) <= 1 And (resLine(3) - cy311) / (cy31 - cy311) >= 0 And (resLine(3) - cy311) / (cy31 - cy311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                ElseIf cx31 - cx311 <> 0 And Math.Abs(cy31 - cy311) < cwWMIN Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(2) - cx311) / (cx31 - cx311) >= 0 And (resLine(2) - cx311) / (cx31 - cx311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                ElseIf Math.Abs(cx31 - cx311) < cwWMIN And Math.Abs(cy31 - cy311) <> 0 Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(3) - cy311) / (cy31 - cy311) >= 0 And (resLine(3) - cy311) / (cy31 - cy311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                End If
                            End If
                            ' On a hit, segment D becomes the piece from the angle-tested point to
                            ' the point on e - 1. Segment e - 1 starts at that second point, the
                            ' segments between take segment D's new values, and cwW becomes e - 1.
                            If hitNo2 = e - 1 Then
                                stLine5(D).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                stLine5(D).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                stLine5(D).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine5(D).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                If hitNo2 <= g Then
                                    stLine5(hitNo2).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine5(hitNo2).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                Else
                                    stLine5(hitNo2 - g - 1).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine5(hitNo2 - g - 1).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                End If

                                For iCc = D + 1 To hitNo2 - 1
                                    If iCc <= g Then
                                        stLine5(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                        stLine5(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                        stLine5(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                        stLine5(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                    Else
                                        stLine5(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                        stLine5(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                        stLine5(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                        stLine5(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                    End If
                                Next iCc
                                cwW = hitNo2
                                CRno = 2
                            End If
                        End If
                        ' Third test, line against line: moved segment D against moved candidate
                        ' e, only if no earlier test hit. And does not short-circuit, so
                        ' JdgLineIntSec is called even when CRno is already set.
                        hitNo3 = 0
                        If MyCal.JdgLineIntSec(sx2, sy2, sx4, sy4, cx32, cy32, cx4, cy4) = True And CRno < 1 Then
                            hitNo3 = e
                            kk = 0
                            For Each X In MyCal.LineIntSec(sx2, sy2, sx4, sy4, cx32, cy32, cx4, cy4)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            ' Segment D now ends at the first two values, and candidate e, wrapped
                            ' past g, starts at the last two; the segments between are collapsed
                            ' onto that piece.
                            stLine5(D).enPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                            stLine5(D).enPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                            If hitNo3 <= g Then
                                stLine5(hitNo3).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine5(hitNo3).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                            Else
                                stLine5(hitNo3 - g - 1).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine5(hitNo3 - g - 1).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                            End If

                            For iCc = D + 1 To hitNo3 - 1
                                If iCc <= g Then
                                    stLine5(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine5(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine5(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine5(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                Else
                                    stLine5(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine5(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine5(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine5(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                End If
                            Next iCc
                            cwW = hitNo3
                            CRno = 3

                        End If

                        ' For the fourth test, all points are shifted so the original vertex at
                        ' the start of candidate e is the origin, which makes cx3 and cy3 zero.
                        sx1 = stLine5(D - 1).enPoint.ptX - llineM(e).stPoint.ptX
                        sy1 = stLine5(D - 1).enPoint.ptY - llineM(e).stPoint.ptY
                        sx2 = stLine5(D).stPoint.ptX - llineM(e).stPoint.ptX
                        sy2 = stLine5(D).stPoint.ptY - llineM(e).stPoint.ptY
                        sx4 = stLine5(D).enPoint.ptX - llineM(e).stPoint.ptX
                        sy4 = stLine5(D).enPoint.ptY - llineM(e).stPoint.ptY

                        cx31 = llineC(e - 1).enPoint.ptX - llineM(e).stPoint.ptX
                        cy31 = llineC(e - 1).enPoint.ptY - llineM(e).stPoint.ptY
                        cx32 = llineC(e).stPoint.ptX - llineM(e).stPoint.ptX
                        cy32 = llineC(e).stPoint.ptY - llineM(e).stPoint.ptY
                        cx3 = llineM(e).stPoint.ptX - llineM(e).stPoint.ptX
                        cy3 = llineM(e).stPoint.ptY - llineM(e).stPoint.ptY
                        cx4 = llineC(e).enPoint.ptX - llineM(e).stPoint.ptX
                        cy4 = llineC(e).enPoint.ptY - llineM(e).stPoint.ptY

                        ' Fourth test: the turn about that vertex between c31 and c32 against
                        ' moved segment D from s2 to s4, whatever stPoly says about either corner.
                        ' Here the last two values are tested by angle and the first two by
                        ' position along segment D.
                        If CRno < 1 Then
                            kk = 0
                            For Each X In MyCal.ArcSegIntSec(cx31, cy31, cx32, cy32, sx2, sy2, sx4, sy4, cw)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            ' Angle range about vertex e, from the angle of c32 up to that of c31,
                            ' widened by 2 * PI when needed.
                            sy21 = MyCal.SegAngfrmOrgn(cx3, cy3, cx31, cy31)
                            sy22 = MyCal.SegAngfrmOrgn(cx3, cy3, cx32, cy32)
                            If sy21 < sy22 Then
                                sy21 = sy21 + PI * 2
                            End If
                            jx2 = MyCal.SegAngfrmOrgn(cx3, cy3, resLine(2), resLine(3))
                            hitNo4 = 0
                            ' An angle-tested point at the origin is not a hit; the position check
                            ' along segment D follows the same per-axis rule as in the second
                            ' test.
                            If resLine(2) <> 0 Or resLine(3) <> 0 Then
                                If sx4 - sx2 <> 0 And sy4 - sy2 <> 0 Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(0) - sx2) / (sx4 - sx2) >= 0 And (resLine(0) - sx2) / (sx4 - sx2) <= 1 And (resLine(1) - sy2) / (sy4 - sy2) >= 0 And (resLine(1) - sy2) / (sy4 - sy2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                ElseIf sx4 - sx2 <> 0 And Math.Abs(sy4 - sy2) < cwWMIN Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(0) - sx2) / (sx4 - sx2) >= 0 And (resLine(0) - sx2) / (sx4 - sx2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                ElseIf Math.Abs(sx4 - sx2) < cwWMIN And Math.Abs(sy4 - sy2) <> 0 Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(1) - sy2) / (sy4 - sy2) >= 0 And (resLine(1) - sy2) / (sy4 - sy2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                End If
                            End If

                            ' On a hit, segment D ends at the point found on it, and the segments
                            ' between D and e become the piece between the two points; candidate e
                            ' itself is not changed.
                            If hitNo4 = e Then
                                stLine5(D).enPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                stLine5(D).enPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                For iCc = D + 1 To hitNo4 - 1
                                    If iCc <= g Then
                                        stLine5(iCc).stPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                        stLine5(iCc).stPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                        stLine5(iCc).enPoint.ptX = resLine(2) + llineM(e).stPoint.ptX
                                        stLine5(iCc).enPoint.ptY = resLine(3) + llineM(e).stPoint.ptY
                                    Else
                                        stLine5(iCc - g - 1).stPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                        stLine5(iCc - g - 1).stPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                        stLine5(iCc - g - 1).enPoint.ptX = resLine(2) + llineM(e).stPoint.ptX
                                        stLine5(iCc - g - 1).enPoint.ptY = resLine(3) + llineM(e).stPoint.ptY
                                    End If
                                Next iCc
                                cwW = hitNo4
                                CRno = 4
                            End If
                        End If

                    Next

                    ' After all candidates, a hit beyond the previous record shortens the next
                    ' search by the distance jumped. Example: D = 2 with a hit at e = 5 gives cwW3
                    ' = 3. D = 3 and 4 are skipped, and D = 5 searches e from 7 to g + 2. If D = 5
                    ' finds nothing further, cwW3 returns to 0.
                    If cwW > cwW2 Then
                        cwW3 = cwW - D
                    Else
                        cwW3 = 0
                    End If

                    cwW2 = cwW
                End If
            Next D

            ' Second outline at distance 10000, built on the same rotated chain and stPoly by the
            ' same steps as the 5000 outline.
            cw = 10000
            g = UBound(stLineM)
            ' stLine10 is class-level, with one moved segment for each stLineM segment.
            ReDim stLine10(g)


            For i = 0 To g
                sx11 = stLineM(i).stPoint.ptX
                sy11 = stLineM(i).stPoint.ptY
                sx12 = stLineM(i).enPoint.ptX
                sy12 = stLineM(i).enPoint.ptY
                n = 0
                For Each X In MyCal.VecParaMoveLeft(sx11, sy11, sx12, sy12, cw)
                    resLine(n) = CDbl(X)
                    n = n + 1
                Next
                stLine10(i).stPoint.ptX = resLine(0)
                stLine10(i).stPoint.ptY = resLine(1)
                stLine10(i).enPoint.ptX = resLine(2)
                stLine10(i).enPoint.ptY = resLine(3)
            Next i
            g = UBound(stLine10)
            ' Joins moved neighbours at corners of at least PI, as for stLine5.
            For i = 0 To g - 1
                sx11 = stLine10(i).stPoint.ptX
                sy11 = stLine10(i).stPoint.ptY
                sx12 = stLine10(i).enPoint.ptX
                sy12 = stLine10(i).enPoint.ptY
                If stPoly(i + 1).inAngle >= PI Then
                    sx111 = stLine10(i + 1).stPoint.ptX
                    sy111 = stLine10(i + 1).stPoint.ptY
                    sx121 = stLine10(i + 1).enPoint.ptX
                    sy121 = stLine10(i + 1).enPoint.ptY
                    n = 0
                    For Each X In MyCal.LineIntSec(sx11, sy11, sx12, sy12, sx111, sy111, sx121, sy121)
                        resLine(n) = CDbl(X)
                        n = n + 1
                    Next

                    If MyCal.JdgLineIntSecS(sx11, sy11, sx12, sy12, sx111, sy111, sx121, sy121) = True Then

                        stLine10(i).enPoint.ptX = resLine(0)
                        stLine10(i).enPoint.ptY = resLine(1)
                        stLine10(i + 1).stPoint.ptX = resLine(2)
                        stLine10(i + 1).stPoint.ptY = resLine(3)
                    End If
                End If
            Next i
            ' Closing corner between segment g and segment 0, using stPoly(0).
            i = g
            sx11 = stLine10(g).stPoint.ptX
            sy11 = stLine10(g).stPoint.ptY
            sx12 = stLine10(g).enPoint.ptX
            sy12 = stLine10(g).enPoint.ptY
            sx21 = stLine10(0).stPoint.ptX
            sy21 = stLine10(0).stPoint.ptY
            sx22 = stLine10(0).enPoint.ptX
            sy22 = stLine10(0).enPoint.ptY
            If stPoly(0).inAngle >= PI Then
                n = 0
                For Each X In MyCal.LineIntSec(sx11, sy11, sx12, sy12, sx21, sy21, sx22, sy22)
                    resLine(n) = CDbl(X)
                    n = n + 1
                Next

                If MyCal.JdgLineIntSecS(sx11, sy11, sx12, sy12, sx21, sy21, sx22, sy22) = True Then
                    stLine10(g).enPoint.ptX = resLine(0)
                    stLine10(g).enPoint.ptY = resLine(1)
                    stLine10(0).stPoint.ptX = resLine(2)
                    stLine10(0).stPoint.ptY = resLine(3)
                End If
            End If


            ' llineC is refilled with two aligned copies of stLine10 as it stands before the
            ' overlap loop.
            ReDim llineC(g * 2 + 1)
            For i = 0 To g Step 1
                llineC(i).stPoint.ptX = stLine10(i).stPoint.ptX
                llineC(i).stPoint.ptY = stLine10(i).stPoint.ptY
                llineC(i).enPoint.ptX = stLine10(i).enPoint.ptX
                llineC(i).enPoint.ptY = stLine10(i).enPoint.ptY

            Next i
            For i = g + 1 To g * 2 + 1 Step 1
                llineC(i).stPoint.ptX = stLine10(i - g - 1).stPoint.ptX
                llineC(i).stPoint.ptY = stLine10(i - g - 1).stPoint.ptY
                llineC(i).enPoint.ptX = stLine10(i - g - 1).enPoint.ptX
                llineC(i).enPoint.ptY = stLine10(i - g - 1).enPoint.ptY
            Next i

            ' Hit tracking starts over for this outline; cwWMIN keeps its value.
            cwW = -1
            cwW2 = 0
            cwW3 = 0

            ' Same four tests as for stLine5, applied to stLine10 with cw = 10000, so the first
            ' test runs only for vertices under 20000 apart.
            For D = 1 To g Step 1
                If D >= cwW Then
                    For e = D + 2 To D + g - cwW3 'llineCの端部をcwW3したのは、場合によって、交点が複数となり、後段の自由端処理に不具合がでるから
                        CRno = 0
                        sx1 = stLine10(D - 1).enPoint.ptX - stLineM(D).stPoint.ptX
                        sy1 = stLine10(D - 1).enPoint.ptY - stLineM(D).stPoint.ptY
                        sx2 = stLine10(D).stPoint.ptX - stLineM(D).stPoint.ptX
                        sy2 = stLine10(D).stPoint.ptY - stLineM(D).stPoint.ptY

                        sx4 = stLine10(D).enPoint.ptX - stLineM(D).stPoint.ptX
                        sy4 = stLine10(D).enPoint.ptY - stLineM(D).stPoint.ptY

                        cx31 = llineC(e - 1).enPoint.ptX - stLineM(D).stPoint.ptX
                        cy31 = llineC(e - 1).enPoint.ptY - stLineM(D).stPoint.ptY

                        cx32 = llineC(e).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy32 = llineC(e).stPoint.ptY - stLineM(D).stPoint.ptY
                        cx3 = llineM(e).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy3 = llineM(e).stPoint.ptY - stLineM(D).stPoint.ptY
                        cx4 = llineC(e).enPoint.ptX - stLineM(D).stPoint.ptX
                        cy4 = llineC(e).enPoint.ptY - stLineM(D).stPoint.ptY

                        cx311 = llineC(e - 1).stPoint.ptX - stLineM(D).stPoint.ptX
                        cy311 = llineC(e - 1).stPoint.ptY - stLineM(D).stPoint.ptY

                        If Math.Sqrt(cx3 ^ 2 + cy3 ^ 2) < cw * 2 Then
                            kk = 0
                            For Each X In MyCal.ArcIntSec(sx1, sy1, sx2, sy2, cx31, cy31, cx32, cy32, cw, cw, cx3, cy3)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            sx21 = MyCal.SegAngfrmOrgn(0, 0, sx1, sy1)
                            sx22 = MyCal.SegAngfrmOrgn(0, 0, sx2, sy2)
                            If sx21 < sx22 Then
                                sx21 = sx21 + PI * 2
                            End If
                            sy21 = MyCal.SegAngfrmOrgn(cx3, cy3, cx31, cy31)
                            sy22 = MyCal.SegAngfrmOrgn(cx3, cy3, cx32, cy32)
                            If sy21 < sy22 Then
                                sy21 = sy21 + PI * 2
                            End If
                            jx1 = MyCal.SegAngfrmOrgn(0, 0, resLine(0), resLine(1))
                            jx2 = MyCal.SegAngfrmOrgn(cx3, cy3, resLine(2), resLine(3))
                            hitNo1 = 0
                            If MyCal.JdgSameAngle(sx22, sx21) = False And MyCal.JdgSameAngle(sy22, sy21) = False Then
                                If ((jx1 >= sx22 And jx1 <= sx21) Or (jx1 + PI * 2 >= sx22 And jx1 + PI * 2 <= sx21)) And ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And resLine(0) * resLine(1) <> 0 Then
                                    hitNo1 = e
                                    stLine10(D).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine10(D).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine10(D).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine10(D).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY

                                    For iCc = D + 1 To hitNo1 - 1
                                        If iCc <= g Then
                                            stLine10(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                            stLine10(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                            stLine10(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                            stLine10(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                        Else
                                            stLine10(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                            stLine10(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                            stLine10(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                            stLine10(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                        End If
                                    Next iCc

                                    cwW = hitNo1
                                    CRno = 1
                                End If
                            End If
                        End If
                        ' Second test: the turn about vertex D against straight candidate e - 1,
                        ' at corners below PI.
                        If CRno < 1 And stPoly(D).inAngle < PI Then
                            kk = 0
                            For Each X In MyCal.ArcSegIntSec(sx1, sy1, sx2, sy2, cx311, cy311, cx31, cy31, cw)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            sx21 = MyCal.SegAngfrmOrgn(0, 0, sx1, sy1)
                            sx22 = MyCal.SegAngfrmOrgn(0, 0, sx2, sy2)
                            If sx21 < sx22 Then
                                sx21 = sx21 + PI * 2
                            End If
                            jx2 = MyCal.SegAngfrmOrgn(0, 0, resLine(0), resLine(1))
                            hitNo2 = 0
                            If resLine(0) <> 0 Or resLine(1) <> 0 Then
                                If cx31 - cx311 <> 0 And cy31 - cy311 <> 0 Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(2) - cx311) / (cx31 - cx311) >= 0 And (resLine(2) - cx311) / (cx31 - cx311) <= 1 And (resLine(3) - cy311) / (cy31 - cy311) >= 0 And (resLine(3) - cy311) / (cy31 - cy311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                ElseIf cx31 - cx311 <> 0 And Math.Abs(cy31 - cy311) < cwWMIN Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(2) - cx311) / (cx31 - cx311) >= 0 And (resLine(2) - cx311) / (cx31 - cx311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                ElseIf Math.Abs(cx31 - cx311) < cwWMIN And Math.Abs(cy31 - cy311) <> 0 Then
                                    If ((jx2 >= sx22 And jx2 <= sx21) Or (jx2 + PI * 2 >= sx22 And jx2 + PI * 2 <= sx21)) And (resLine(3) - cy311) / (cy31 - cy311) >= 0 And (resLine(3) - cy311) / (cy31 - cy311) <= 1 Then
                                        hitNo2 = e - 1
                                    End If
                                End If
                            End If
                            If hitNo2 = e - 1 Then
                                stLine10(D).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                stLine10(D).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                stLine10(D).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine10(D).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                If hitNo2 <= g Then
                                    stLine10(hitNo2).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine10(hitNo2).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                Else
                                    stLine10(hitNo2 - g - 1).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine10(hitNo2 - g - 1).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                End If
                                For iCc = D + 1 To hitNo2 - 1
                                    If iCc <= g Then
                                        stLine10(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                        stLine10(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                        stLine10(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                        stLine10(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                    Else
                                        stLine10(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                        stLine10(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                        stLine10(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                        stLine10(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                    End If
                                Next iCc

                                cwW = hitNo2
                                CRno = 2
                            End If
                        End If
                        hitNo3 = 0
                        ' Third test, straight moved segment D against straight moved candidate e.
                        If MyCal.JdgLineIntSec(sx2, sy2, sx4, sy4, cx32, cy32, cx4, cy4) = True And CRno < 1 Then
                            hitNo3 = e
                            kk = 0
                            For Each X In MyCal.LineIntSec(sx2, sy2, sx4, sy4, cx32, cy32, cx4, cy4)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            stLine10(D).enPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                            stLine10(D).enPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                            If hitNo3 <= g Then
                                stLine10(hitNo3).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine10(hitNo3).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                            Else
                                stLine10(hitNo3 - g - 1).stPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                stLine10(hitNo3 - g - 1).stPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                            End If
                            For iCc = D + 1 To hitNo3 - 1
                                If iCc <= g Then
                                    stLine10(iCc).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine10(iCc).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine10(iCc).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine10(iCc).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                Else
                                    stLine10(iCc - g - 1).stPoint.ptX = resLine(0) + stLineM(D).stPoint.ptX
                                    stLine10(iCc - g - 1).stPoint.ptY = resLine(1) + stLineM(D).stPoint.ptY
                                    stLine10(iCc - g - 1).enPoint.ptX = resLine(2) + stLineM(D).stPoint.ptX
                                    stLine10(iCc - g - 1).enPoint.ptY = resLine(3) + stLineM(D).stPoint.ptY
                                End If
                            Next iCc

                            cwW = hitNo3
                            CRno = 3
                        End If

                        ' Re-centred on the vertex at the start of candidate e for the fourth
                        ' test.
                        sx1 = stLine10(D - 1).enPoint.ptX - llineM(e).stPoint.ptX
                        sy1 = stLine10(D - 1).enPoint.ptY - llineM(e).stPoint.ptY
                        sx2 = stLine10(D).stPoint.ptX - llineM(e).stPoint.ptX
                        sy2 = stLine10(D).stPoint.ptY - llineM(e).stPoint.ptY
                        sx4 = stLine10(D).enPoint.ptX - llineM(e).stPoint.ptX
                        sy4 = stLine10(D).enPoint.ptY - llineM(e).stPoint.ptY

                        cx31 = llineC(e - 1).enPoint.ptX - llineM(e).stPoint.ptX
                        cy31 = llineC(e - 1).enPoint.ptY - llineM(e).stPoint.ptY
                        cx32 = llineC(e).stPoint.ptX - llineM(e).stPoint.ptX
                        cy32 = llineC(e).stPoint.ptY - llineM(e).stPoint.ptY
                        cx3 = llineM(e).stPoint.ptX - llineM(e).stPoint.ptX
                        cy3 = llineM(e).stPoint.ptY - llineM(e).stPoint.ptY
                        cx4 = llineC(e).enPoint.ptX - llineM(e).stPoint.ptX
                        cy4 = llineC(e).enPoint.ptY - llineM(e).stPoint.ptY

                        ' Fourth test: the turn about vertex e against moved segment D.
                        If CRno < 1 Then
                            kk = 0
                            For Each X In MyCal.ArcSegIntSec(cx31, cy31, cx32, cy32, sx2, sy2, sx4, sy4, cw)
                                resLine(kk) = CDbl(X)
                                kk = kk + 1
                            Next
                            sy21 = MyCal.SegAngfrmOrgn(cx3, cy3, cx31, cy31)
                            sy22 = MyCal.SegAngfrmOrgn(cx3, cy3, cx32, cy32)
                            If sy21 < sy22 Then
                                sy21 = sy21 + PI * 2
                            End If
                            jx2 = MyCal.SegAngfrmOrgn(cx3, cy3, resLine(2), resLine(3))
                            hitNo4 = 0
                            If resLine(2) <> 0 Or resLine(3) <> 0 Then
                                If sx4 - sx2 <> 0 And sy4 - sy2 <> 0 Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(0) - sx2) / (sx4 - sx2) >= 0 And (resLine(0) - sx2) / (sx4 - sx2) <= 1 And (resLine(1) - sy2) / (sy4 - sy2) >= 0 And (resLine(1) - sy2) / (sy4 - sy2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                ElseIf sx4 - sx2 <> 0 And Math.Abs(sy4 - sy2) < cwWMIN Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(0) - sx2) / (sx4 - sx2) >= 0 And (resLine(0) - sx2) / (sx4 - sx2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                ElseIf Math.Abs(sx4 - sx2) < cwWMIN And Math.Abs(sy4 - sy2) <> 0 Then
                                    If ((jx2 >= sy22 And jx2 <= sy21) Or (jx2 + PI * 2 >= sy22 And jx2 + PI * 2 <= sy21)) And (resLine(1) - sy2) / (sy4 - sy2) >= 0 And (resLine(1) - sy2) / (sy4 - sy2) <= 1 Then
                                        hitNo4 = e
                                    End If
                                End If
                            End If

                            If hitNo4 = e Then
                                stLine10(D).enPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                stLine10(D).enPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                For iCc = D + 1 To hitNo4 - 1
                                    If iCc <= g Then
                                        stLine10(iCc).stPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                        stLine10(iCc).stPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                        stLine10(iCc).enPoint.ptX = resLine(2) + llineM(e).stPoint.ptX
                                        stLine10(iCc).enPoint.ptY = resLine(3) + llineM(e).stPoint.ptY
                                    Else
                                        stLine10(iCc - g - 1).stPoint.ptX = resLine(0) + llineM(e).stPoint.ptX
                                        stLine10(iCc - g - 1).stPoint.ptY = resLine(1) + llineM(e).stPoint.ptY
                                        stLine10(iCc - g - 1).enPoint.ptX = resLine(2) + llineM(e).stPoint.ptX
                                        stLine10(iCc - g - 1).enPoint.ptY = resLine(3) + llineM(e).stPoint.ptY
                                    End If
                                Next iCc
                                cwW = hitNo4
                                CRno = 4
                            End If
                        End If

                    Next

                    ' Shortens the next candidate range after a jump, as in the 5000 outline.
                    If cwW > cwW2 Then
                        cwW3 = cwW - D
                    Else
                        cwW3 = 0
                    End If

                    cwW2 = cwW
                End If
            Next D

            ' AreaCal is taken for both outlines and the absolute values are summed, so the sign
            ' of its result does not affect the choice.
            Dim S55 As Double = Math.Abs(AreaCal(stLine5))
            S1010 = Math.Abs(AreaCal(stLine10))
            S55and1010 = S55 + S1010

            ' A strict comparison keeps the earlier rotation on a tie.
            If S55and1010 > Smax2and2 Then
                Smax2and2 = S55and1010


                ' The class-level arrays are rebuilt on the next rotation, so the best one is
                ' copied element by element into the locals; Line5 and Line10 are sized from
                ' stLineM, which matches stLine5 and stLine10.
                g = UBound(stLineM)
                ReDim stLineM5(g)
                ReDim dLoadWideM5(g)
                ReDim iLineM5(g)
                ReDim Line5(g)
                ReDim Line10(g)
                For i = 0 To g
                    stLineM5(i).stPoint.ptX = stLineM(i).stPoint.ptX
                    stLineM5(i).stPoint.ptY = stLineM(i).stPoint.ptY
                    stLineM5(i).enPoint.ptX = stLineM(i).enPoint.ptX
                    stLineM5(i).enPoint.ptY = stLineM(i).enPoint.ptY
                    ' dLoadWideM is copied alongside, so each value stays paired with its rotated
                    ' segment.
                    dLoadWideM5(i) = dLoadWideM(i)

                    iLineM5(i).stPoint.ptX = iLineM(i).stPoint.ptX
                    iLineM5(i).stPoint.ptY = iLineM(i).stPoint.ptY
                    iLineM5(i).enPoint.ptX = iLineM(i).enPoint.ptX
                    iLineM5(i).enPoint.ptY = iLineM(i).enPoint.ptY

                    Line5(i).stPoint.ptX = stLine5(i).stPoint.ptX
                    Line5(i).stPoint.ptY = stLine5(i).stPoint.ptY
                    Line5(i).enPoint.ptX = stLine5(i).enPoint.ptX
                    Line5(i).enPoint.ptY = stLine5(i).enPoint.ptY

                    Line10(i).stPoint.ptX = stLine10(i).stPoint.ptX
                    Line10(i).stPoint.ptY = stLine10(i).stPoint.ptY
                    Line10(i).enPoint.ptX = stLine10(i).enPoint.ptX
                    Line10(i).enPoint.ptY = stLine10(i).enPoint.ptY

                Next i
            End If

        Next
        ' The ReDims allocate one-element arrays that the assignments below replace at once, so
        ' each output refers to the local array of the kept rotation.
        ReDim stLineM(0)
        ReDim dLoadWideM(0)
        ReDim iLineM(0)
        ReDim stLine5(0)
        ReDim stLine10(0)
        ' After this, stLineM, iLineM, dLoadWideM, stLine5 and stLine10 describe the kept
        ' rotation. stPoly is left as built for the last rotation tried, and iLine3 and dLoadWide3
        ' keep the unrotated trimmed order.
        stLineM = stLineM5
        dLoadWideM = dLoadWideM5
        iLineM = iLineM5
        stLine5 = Line5
        stLine10 = Line10

    End Sub

End Class
