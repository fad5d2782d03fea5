Partial Public Class TextWork

    ''' <summary>
    ''' Rebuilds the entry list in sArrayJ and overwrites the file. It drops the first entry,
    ''' sets the "cn" entry and cuts everything after the first "#". It then appends a layer
    ''' header, the drawing entries selected by EnshowFlg, HeisaFlg and the Boolean flags, a
    ''' matching trailer and a closing "#". Entry forms: "x1 y1 x2 y2" for a line, "ch" for
    ''' text, "ci x y r a1 a2" for a circle or arc in degrees, and "lg", "ly", "lc", "lt" for
    ''' state.
    ''' </summary>
    Public Sub TextOut(ByVal InptFlg As Integer)
        ' The variable s is reused throughout as the index of the last slot of sArrayJ, read fresh
        ' with UBound before each write. i, j and k are loop counters, and j also holds the
        ' position of the first "#" entry during the cut near the top. Every section shares these
        ' locals, so a section must set each one it reads. It must not rely on what the previous
        ' section left behind, because that depends on which flags were set.
        Dim i As Integer, j As Integer, k As Integer, s As Integer
        ' Radius is written straight into the "ci" corner-arc entries. It is 5000 and 10000 for
        ' the plan-view corner arcs and 3000 and 5000 for the upper-floor arcs, each set just
        ' before its own pass. As an Integer it is joined into the text with no decimal part,
        ' unlike the Double coordinates around it.
        Dim Radius As Integer

        ' In most sections dx1/dy1 hold either a segment midpoint, which is the base of a
        ' dimension line, or the corner used as an arc centre. dx2/dy2 usually hold the far end of
        ' a 5000 dimension. ax1/ay1 switch between a unit direction and a point depending on the
        ' section, so each section assigns them before reading them.
        Dim dx1 As Double, dy1 As Double, dx2 As Double, dy2 As Double, ax1 As Double, ay1 As Double
        Dim ax2 As Double, ay2 As Double, ax3 As Double, ay3 As Double, ax4 As Double, ay4 As Double
        ' px1..py2 hold the segment being processed. px0/py0 and px6/py6 carry the text direction
        ' written into a "ch" entry, px7/py7 its anchor, and pax/pay with px3..py5 the end points
        ' of the two bars of a dimension.
        Dim px0 As Double, py0 As Double, px1 As Double, py1 As Double, px2 As Double, py2 As Double
        Dim px3 As Double, py3 As Double, px4 As Double, py4 As Double, px5 As Double, py5 As Double
        Dim px6 As Double, py6 As Double, px7 As Double, py7 As Double
        ' arcCnt counts the corner arcs written in a pass, and a zero count after a plan-view pass
        ' triggers the notice. Near the top it is also used as the index of the "cn" entry, before
        ' any counting starts.
        Dim arcCnt As Double
        Dim dx3 As Double, dy3 As Double, dx4 As Double, dy4 As Double, ax10 As Double, ay10 As Double
        Dim bx1 As Double, by1 As Double, bx2 As Double, by2 As Double
        ' kx0 and ky0 stay Nothing until the stLineER3 dimension block allocates them with ReDim.
        ' The stLineER5 pass tests for Nothing and for the upper bound before indexing them, so
        ' that pass still runs when the stLineER3 block never ran or allocated fewer slots.
        Dim kx0() As Double, ky0() As Double
        Dim pax As Double, pay As Double
        ' RoadWide holds the measured length of one road-width line. It is rounded to a whole
        ' number before it is written as the label text and before its character count sets the
        ' label shift.
        Dim RoadWide As Double
        Dim sMoji As String
        ' Kakudo1 and Kakudo2 hold the two arc end directions. They are in radians while the
        ' quadrant logic runs, and MyCal.RadToDeg converts them into the form written into "ci"
        ' entries.
        Dim Kakudo1 As Double, Kakudo2 As Double
        Dim LyrNum As Integer
        ' JudgeHit is 0 for no hit and 1 for a hit. In the stLineER3 section it also takes 2 for a
        ' hit on the NormalVectorRC side. JudgeHit2 is the separate 10 m result of the first
        ' distance block. Flg marks a みなし segment that matches an original line, and KouzouUmu
        ' decides whether a corner gets an arc.
        Dim Flg As Integer, JudgeHit As Integer, JudgeHit2 As Integer, KouzouUmu As Integer
        ' divNum is 2 or 3 and sets how far along an upper-floor segment its label sits: half way
        ' or a third of the way from the start point.
        Dim divNum As Double

        Dim PI As Double

        ' Atan(1) is π/4, so multiplying by 4 gives π to Double precision. PI is used only by the
        ' quadrant corrections in the arc sections.
        PI = Math.Atan(1) * 4

        '削除処理
        s = UBound(sArrayJ)
        ' Shifts every entry down one slot and trims the last one, which drops the first
        ' entry. sArrayJ needs at least two entries here. With only one, the array becomes
        ' empty, and the index writes that follow have no slot to write to.
        For i = 0 To s - 1
            sArrayJ(i) = sArrayJ(i + 1)
        Next
        ' For example, five entries (UBound 4) become the old entries 1 to 4 at indexes 0 to 3,
        ' and the old entry 0 is gone.
        ReDim Preserve sArrayJ(s - 1)

        ' s is read again because the array just shrank, and the "cn" search below must stop at
        ' the new bound.
        s = UBound(sArrayJ)

        ' arcCnt is borrowed as an index here. The loop never exits early, so the last entry
        ' starting with "cn" is the one replaced. If none matches, arcCnt stays 0 and the first
        ' entry is overwritten.
        arcCnt = 0
        For i = 0 To s
            If Left(sArrayJ(i), 2) = "cn" Then
                arcCnt = i
            End If
        Next
        ' TextIn reads a "cn" entry back through Right(S, 1), so only the last character of this
        ' value returns. A type of 3 writes "cn3" and reads back as 3. A type of 10 writes "cn10"
        ' and reads back as 0, and TextIn then turns 0 into 10, so that case also round-trips.
        sArrayJ(arcCnt) = "cn" & iCngTxtType '変換レイヤグループの色タイプ設定

        j = 0
        s = UBound(sArrayJ)
        ' This search stops at the first "#", unlike the "cn" search above, which keeps the last
        ' match. Entries after that first "#" are the ones the ReDim below drops.
        For i = 0 To s
            If Left(sArrayJ(i), 1) = "#" Then
                j = i
                Exit For
            End If
        Next
        ' Keeps every entry up to and including the first one that starts with "#", and drops
        ' everything after it. The "#" slot becomes the spare slot, and the "lg" header
        ' overwrites it next. "#" is written back as the final entry at the end. If no entry
        ' starts with "#", j stays 0 and only the first entry survives.
        ReDim Preserve sArrayJ(j)

        'レイヤグループ設定

        If sCngLayerG = "a" Or sCngLayerG = "A" Then
            ' The letter mapping is the same as the one TextIn uses for sLayerG. A group letter
            ' from a to f, in either case, selects entries 10 to 15 of iLyrNm on both the reading
            ' and the writing side.
            LyrNum = 10
        ElseIf sCngLayerG = "b" Or sCngLayerG = "B" Then
            LyrNum = 11
        ElseIf sCngLayerG = "c" Or sCngLayerG = "C" Then
            LyrNum = 12
        ElseIf sCngLayerG = "d" Or sCngLayerG = "D" Then
            LyrNum = 13
        ElseIf sCngLayerG = "e" Or sCngLayerG = "E" Then
            LyrNum = 14
        ElseIf sCngLayerG = "f" Or sCngLayerG = "F" Then
            LyrNum = 15
        Else
            ' Any other value goes through Val, so "7" selects entry 7. Val returns a Double,
            ' which is converted to the Integer LyrNum before it indexes iLyrNm.
            LyrNum = Val(sCngLayerG)
        End If

        ' The group's stored value is inverted; for example, a stored 0.01 gives 1 / 0.01 =
        ' 100.
        iCngScale = 1 / (iLyrNm(LyrNum))

        ' This only warns. All text sizes and offsets below still use iScale, not the group's
        ' scale.
        If HouikakuFlg = 0 And iCngScale <> iScale Then
            ' The test compares the two inverted group values as Doubles. With stored values 100
            ' and 90.5, iCngScale is 0.01 and iScale is about 0.01105, so the message appears. A
            ' nonzero HouikakuFlg suppresses it, and in every case the method goes on.
            MessageBox.Show("レイヤグループの縮尺が異なるため正しく描画できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        ' Every append follows the same order: write into the last slot, then grow the array
        ' by one. The last slot of sArrayJ is therefore always empty and is the next write
        ' target. A new entry that grows the array before reading UBound would leave an empty
        ' line. One that writes without growing would be overwritten by the next entry.
        s = UBound(sArrayJ)
        ' TextIn reads "lg", "ly", "lc" and "lt" entries with Right(S, 1). A value written here
        ' must therefore be a single character to read back unchanged.
        sArrayJ(s) = "lg" & sCngLayerG
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        sArrayJ(s) = "ly" & sCngLayerY
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        sArrayJ(s) = "lc" & iCngLnType
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        ' Line type starts at 1. Each section that switches to 6 for its own lines switches
        ' back to 1 afterwards, so entries that follow are not drawn in type 6.
        sArrayJ(s) = "lt" & 1
        ReDim Preserve sArrayJ(s + 1)

        '入力する図形――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――――

        '延焼境界線

        If EnshowFlg = 0 Then

            '火災見立て線（５ｍ）
            For i = 0 To UBound(stLine5)
                ' The 5 m lines come from stLine5 and are written one entry per segment. They come
                ' before any line-type switch, so they are drawn in line type 1 from the header.
                px1 = stLine5(i).stPoint.ptX
                py1 = stLine5(i).stPoint.ptY
                px2 = stLine5(i).enPoint.ptX
                py2 = stLine5(i).enPoint.ptY
                s = UBound(sArrayJ)
                ' Every entry is written, including all-zero ones. Numbers are joined with &,
                ' which formats a Double using the current culture, so a culture with a comma
                ' decimal separator changes the text.
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

            '火災見立て線（１０ｍ）
            For i = 0 To UBound(stLine10)
                ' The 10 m lines follow the 5 m lines in the same "x1 y1 x2 y2" form and also use
                ' line type 1.
                px1 = stLine10(i).stPoint.ptX
                py1 = stLine10(i).stPoint.ptY
                px2 = stLine10(i).enPoint.ptX
                py2 = stLine10(i).enPoint.ptY
                s = UBound(sArrayJ)
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

        End If

        'みなし線

        If HeisaFlg = 1 And EnshowFlg = 0 Then
            ' This block needs HeisaFlg 1, EnshowFlg 0 and bMinashiLine. The HeisaFlg 0 side
            ' writes its own みなし lines from stNewHassanMM and the stCarv sets further down.
            If bMinashiLine = True Then
                s = UBound(sArrayJ)
                ' Only the みなし lines are drawn in line type 6; line type 1 is set again right
                ' after them.
                sArrayJ(s) = "lt" & 6
                ReDim Preserve sArrayJ(s + 1)

                ' stLineM holds the boundary segments. The corner-arc section also uses it, taking
                ' arc centres from stLineM(i) paired with stLine5(i) and stLine10(i), and the
                ' label section scans it again. Its order is therefore what those later sections
                ' rely on.
                For i = 0 To UBound(stLineM)
                    px1 = stLineM(i).stPoint.ptX
                    py1 = stLineM(i).stPoint.ptY
                    px2 = stLineM(i).enPoint.ptX
                    py2 = stLineM(i).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next i

                s = UBound(sArrayJ)
                sArrayJ(s) = "lt" & 1
                ReDim Preserve sArrayJ(s + 1)
            End If
        End If

        ' Distance dimensions for the boundary need bRikauDstncWrite and EnshowFlg 0. HeisaFlg is
        ' not tested here, so this block runs for either of its values.
        If bRikauDstncWrite = True Then
            If EnshowFlg = 0 Then
                ' Each boundary segment is checked on its own. Depending on the probes below, a
                ' segment gets no dimension, the 5000 one, the 10000 one, or both.
                For i = 0 To UBound(stLineM)
                    px1 = stLineM(i).stPoint.ptX
                    py1 = stLineM(i).stPoint.ptY
                    px2 = stLineM(i).enPoint.ptX
                    py2 = stLineM(i).enPoint.ptY
                    ' Only boundary segments longer than 10000 get distance dimensions.
                    If Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2) > 10000 Then
                        ' dx1/dy1 is the segment midpoint and the fixed base of the 5000
                        ' dimension. For a segment from (0,0) to (20000,0) it is (10000,0).
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        ' dx2/dy2 lies 5000 out from the segment midpoint along NormalVectorLC
                        ' of the segment's unit direction. This fixes which side the dimension
                        ' is drawn on.
                        dx2 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5000
                        dy2 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5000
                        ' A 20-long probe from 4990 to 5010 along the same normal. A hit means
                        ' a 5 m line passes within ±10 of the 5000 point. Only then is the
                        ' 5000 dimension drawn.
                        ax3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 4990
                        ay3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 4990
                        ax4 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5010
                        ay4 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5010
                        ' JudgeHit is reset for each segment. The loop below does not exit on a
                        ' hit, so every stLine5 entry is tested, but one hit is enough to set the
                        ' flag.
                        JudgeHit = 0
                        For k = 0 To UBound(stLine5)
                            bx1 = stLine5(k).stPoint.ptX
                            by1 = stLine5(k).stPoint.ptY
                            bx2 = stLine5(k).enPoint.ptX
                            by2 = stLine5(k).enPoint.ptY
                            ' JdgLineIntSec receives the probe first and the tested line second.
                            ' Only a True result is used, so one crossing anywhere among the 5 m
                            ' lines sets the flag.
                            If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                                JudgeHit = 1
                            End If
                        Next
                        ' The same probe at 9990 to 10010, tested against the 10 m lines.
                        ax3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 9990
                        ay3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 9990
                        ax4 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 10010
                        ay4 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 10010
                        ' JudgeHit2 is kept apart from JudgeHit, so the 10 m result does not
                        ' overwrite the 5 m one before both are used below.
                        JudgeHit2 = 0
                        For k = 0 To UBound(stLine10)
                            bx1 = stLine10(k).stPoint.ptX
                            by1 = stLine10(k).stPoint.ptY
                            bx2 = stLine10(k).enPoint.ptX
                            by2 = stLine10(k).enPoint.ptY
                            If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                                JudgeHit2 = 1
                            End If
                        Next
                        ' A dimension is built from six entries: the dimension line, one end bar
                        ' at each end, the text and one end circle at each end.
                        If JudgeHit = 1 Then
                            s = UBound(sArrayJ)
                            ' The dimension line runs from the midpoint on the segment out to
                            ' dx2/dy2, 5000 along the NormalVectorLC direction.
                            sArrayJ(s) = dx1 & " " & dy1 & " " & dx2 & " " & dy2
                            ReDim Preserve sArrayJ(s + 1)
                            ' End bars run 1000 each way along the segment direction. That
                            ' makes them 2000 long and perpendicular to the dimension line.
                            pax = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            ' pax/pay and px3/py3 are the ends of the bar at the outer point, and
                            ' px4..py5 are the ends of the bar at the midpoint. For a horizontal
                            ' segment both bars are horizontal, 2000 long and centred on their
                            ' points.
                            pay = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px3 = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py3 = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            px4 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            py4 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px5 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py5 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            s = UBound(sArrayJ)
                            sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                            ReDim Preserve sArrayJ(s + 1)
                            ' The text is the fixed value 5000, not a measured distance. The
                            ' dimension line itself is built to that length.
                            sMoji = "5000"
                            ' px0/py0 is the dimension vector itself, 5000 long, so the text runs
                            ' along the dimension line. The flip rule below may reverse it but
                            ' does not change its length.
                            px0 = dx2 - dx1
                            py0 = dy2 - dy1
                            ' px7/py7 starts at the middle of the dimension line, 2500 out from
                            ' the segment. It is then moved along the line by a quarter of the
                            ' text width.
                            px7 = (dx1 + dx2) / 2
                            py7 = (dy1 + dy2) / 2
                            ' ax1/ay1 is the unit direction of the dimension line, from the
                            ' segment out to dx2/dy2. The anchor shift below is made along it and
                            ' uses the direction from before any flip.
                            ax1 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtX
                            ay1 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtY
                            ' Reverses the text direction when it points down-left or straight
                            ' down, steeper than 45° down-right, or shallower than 45°
                            ' up-left. The text angle therefore ends between -45° and 135°.
                            ' For example, (-3, -4) becomes (3, 4). A segment gets the same
                            ' label direction whichever end it starts from, except on the
                            ' exact -45°/135° diagonal, where both directions are kept. The
                            ' slope divisions only run where px0 is non-zero.
                            If px0 <= 0 And py0 < 0 Then
                                px0 *= -1
                                py0 *= -1
                                ' After a flip, the anchor moves back against the new reading
                                ' direction by Len * siTxtTypeW / iScale / 4. For the
                                ' 4-character "5000" that is exactly siTxtTypeW / iScale. Len
                                ' counts characters, so a full-width character counts the same
                                ' as a digit.
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                            ElseIf px0 > 0 And py0 < 0 Then
                                ' The slope test splits the lower right quarter at 45°. For (3,
                                ' -4) the ratio is 4/3, so the vector becomes (-3, 4). For (4, -3)
                                ' the ratio is 0.75, and the vector is kept.
                                If Math.Abs(py0 / px0) > 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    ' With siTxtTypeW 2.5 and iScale 0.01, the shift is 4 × 2.5 /
                                    ' 0.01 / 4 = 250 along ax1/ay1.
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    ' Without a flip the reading direction is ax1/ay1 itself,
                                    ' so the same quarter-width shift goes the other way,
                                    ' again against the reading direction.
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            ElseIf px0 < 0 And py0 >= 0 Then
                                ' For (-4, 3) the ratio is 0.75, so the vector becomes (4, -3).
                                ' For (-3, 4) it is kept. A vector straight to the left has py0 =
                                ' 0 and ratio 0, so it is always flipped in this rule.
                                If Math.Abs(py0 / px0) < 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            Else
                                ' This branch takes the remaining vectors: right and up (px0 > 0,
                                ' py0 >= 0), straight up (px0 = 0, py0 > 0) and the zero vector.
                                ' They are kept as they are.
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            End If
                            ' Growing the array before writing gives the same result here,
                            ' because s was read first. The text goes into the old last slot,
                            ' and the new last slot stays empty as the next target.
                            s = UBound(sArrayJ)
                            ReDim Preserve sArrayJ(s + 1)
                            ' Text entry: "ch x y dx dy", then a single leading double quote
                            ' and the text, with no closing quote.
                            sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px0 & " " & py0 & " " & """" & sMoji
                            ' Both circles use the text-height radius. With siTxtTypeH 2.5 and
                            ' iScale 0.01 it is 2.5 / 10 / 0.01 × 2 = 50.
                            s = UBound(sArrayJ)
                            ' Draws a small full circle (0 to 360) at each end of the
                            ' dimension. The radius, siTxtTypeH / 10 / iScale * 2, is a fifth
                            ' of the scaled text height: siTxtTypeH / iScale = 5 gives radius
                            ' 1.
                            sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ci " & dx2 & " " & dy2 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                        End If

                        ' The 10 m dimension is independent of the 5 m one, so both can be
                        ' drawn for the same segment.
                        If JudgeHit2 = 1 Then
                            ' Starts twice the scaled text height along the segment from the
                            ' midpoint, so it does not overlap the 5000 dimension drawn from
                            ' the midpoint.
                            dx3 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * siTxtTypeH / iScale * 2
                            ' With siTxtTypeH 2.5 and iScale 0.01 the offset is 2.5 / 0.01 × 2 =
                            ' 500 along the segment from the midpoint.
                            dy3 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * siTxtTypeH / iScale * 2
                            ' dx4/dy4 is 10000 out from dx3 on the same NormalVectorLC side as the
                            ' 5000 dimension. The two dimension lines are therefore parallel, 500
                            ' apart in the example above.
                            dx4 = dx3 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 10000
                            dy4 = dy3 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 10000
                            s = UBound(sArrayJ)
                            sArrayJ(s) = dx3 & " " & dy3 & " " & dx4 & " " & dy4
                            ReDim Preserve sArrayJ(s + 1)
                            pax = dx4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            pay = dy4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px3 = dx4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py3 = dy4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            px4 = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            py4 = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px5 = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py5 = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            s = UBound(sArrayJ)
                            sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                            ReDim Preserve sArrayJ(s + 1)
                            ' Gives "10000", which has 5 characters, so the anchor shift is
                            ' 1.25 × siTxtTypeW / iScale.
                            sMoji = "10000"
                            ' The text vector is again the full dimension vector, here 10000 long,
                            ' and px7 starts at its middle, 5000 out from the segment.
                            px0 = dx4 - dx3
                            py0 = dy4 - dy3
                            px7 = (dx3 + dx4) / 2
                            py7 = (dy3 + dy4) / 2
                            ax1 = MyCal.AxisToUnitC(dx3, dy3, dx4, dy4).amtX
                            ay1 = MyCal.AxisToUnitC(dx3, dy3, dx4, dy4).amtY
                            If px0 <= 0 And py0 < 0 Then
                                px0 *= -1
                                py0 *= -1
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                            ElseIf px0 > 0 And py0 < 0 Then
                                If Math.Abs(py0 / px0) > 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            ElseIf px0 < 0 And py0 >= 0 Then
                                If Math.Abs(py0 / px0) < 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            Else
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            ReDim Preserve sArrayJ(s + 1)
                            sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px0 & " " & py0 & " " & """" & sMoji
                            s = UBound(sArrayJ)
                            ' Circles mark both ends of the 10000 dimension, at dx3 on the segment
                            ' and at dx4 out from it, with the same text-height radius.
                            sArrayJ(s) = "ci " & dx3 & " " & dy3 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ci " & dx4 & " " & dy4 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                        End If

                    End If
                Next
            End If

        End If

        '新版本延焼線（平面）
        If HeisaFlg = 0 Then

            '火災見立て線5m平面
            For i = 0 To UBound(stNewHassanM5)
                ' Each stNewHassanM5 entry carries two lines, stLine(0) and stLine(1), and
                ' both are drawn in separate loops.
                px1 = stNewHassanM5(i).stLine(0).stPoint.ptX
                py1 = stNewHassanM5(i).stLine(0).stPoint.ptY
                px2 = stNewHassanM5(i).stLine(0).enPoint.ptX
                py2 = stNewHassanM5(i).stLine(0).enPoint.ptY
                s = UBound(sArrayJ)
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

            ' All stLine(0) entries are written before any stLine(1) entry. The two lines of one
            ' stNewHassanM5 entry therefore do not sit next to each other in the file.
            For i = 0 To UBound(stNewHassanM5)
                px1 = stNewHassanM5(i).stLine(1).stPoint.ptX
                py1 = stNewHassanM5(i).stLine(1).stPoint.ptY
                px2 = stNewHassanM5(i).stLine(1).enPoint.ptX
                py2 = stNewHassanM5(i).stLine(1).enPoint.ptY
                s = UBound(sArrayJ)
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

            '火災見立て線10m平面
            For i = 0 To UBound(stNewHassanM10)
                ' The 10 m lines repeat the two-loop order: all stLine(0) lines, then all
                ' stLine(1) lines. As with the 5 m ones, no entry is filtered, so an all-zero line
                ' is written as "0 0 0 0".
                px1 = stNewHassanM10(i).stLine(0).stPoint.ptX
                py1 = stNewHassanM10(i).stLine(0).stPoint.ptY
                px2 = stNewHassanM10(i).stLine(0).enPoint.ptX
                py2 = stNewHassanM10(i).stLine(0).enPoint.ptY
                s = UBound(sArrayJ)
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

            For i = 0 To UBound(stNewHassanM10)
                px1 = stNewHassanM10(i).stLine(1).stPoint.ptX
                py1 = stNewHassanM10(i).stLine(1).stPoint.ptY
                px2 = stNewHassanM10(i).stLine(1).enPoint.ptX
                py2 = stNewHassanM10(i).stLine(1).enPoint.ptY
                s = UBound(sArrayJ)
                sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                ReDim Preserve sArrayJ(s + 1)
            Next i

            'みなし線
            If bMinashiLine = True Then
                ' This block sits inside HeisaFlg 0 and does not test EnshowFlg. The みなし lines on
                ' this side are therefore written for either EnshowFlg value.
                s = UBound(sArrayJ)
                ' Line type 6 covers the stNewHassanMM lines and both stCarv sets; line type 1
                ' is set again after them.
                sArrayJ(s) = "lt" & 6
                ReDim Preserve sArrayJ(s + 1)

                '第1種２施設線
                For i = 0 To UBound(stNewHassanMM)
                    ' stNewHassanMM is walked like stNewHassanM5: first all stLine(0) lines, then
                    ' all stLine(1) lines.
                    px1 = stNewHassanMM(i).stLine(0).stPoint.ptX
                    py1 = stNewHassanMM(i).stLine(0).stPoint.ptY
                    px2 = stNewHassanMM(i).stLine(0).enPoint.ptX
                    py2 = stNewHassanMM(i).stLine(0).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next i

                For i = 0 To UBound(stNewHassanMM)
                    px1 = stNewHassanMM(i).stLine(1).stPoint.ptX
                    py1 = stNewHassanMM(i).stLine(1).stPoint.ptY
                    px2 = stNewHassanMM(i).stLine(1).enPoint.ptX
                    py2 = stNewHassanMM(i).stLine(1).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next i

                '左側建物２施設線
                For i = 0 To UBound(stNewHassanLM)
                    ' Each entry holds a list of segments in stCarv, and every one is written.
                    For k = 0 To UBound(stNewHassanLM(i).stCarv)
                        ' The inner bound is read per entry, so each stCarv list may have its own
                        ' length.
                        px1 = stNewHassanLM(i).stCarv(k).stPoint.ptX
                        py1 = stNewHassanLM(i).stCarv(k).stPoint.ptY
                        px2 = stNewHassanLM(i).stCarv(k).enPoint.ptX
                        py2 = stNewHassanLM(i).stCarv(k).enPoint.ptY
                        s = UBound(sArrayJ)
                        sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                        ReDim Preserve sArrayJ(s + 1)
                    Next k
                Next i

                '右側建物２施設線
                For i = 0 To UBound(stNewHassanRM)
                    For k = 0 To UBound(stNewHassanRM(i).stCarv)
                        px1 = stNewHassanRM(i).stCarv(k).stPoint.ptX
                        py1 = stNewHassanRM(i).stCarv(k).stPoint.ptY
                        px2 = stNewHassanRM(i).stCarv(k).enPoint.ptX
                        py2 = stNewHassanRM(i).stCarv(k).enPoint.ptY
                        s = UBound(sArrayJ)
                        sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                        ReDim Preserve sArrayJ(s + 1)
                    Next k
                Next i
                ' Switching back here means the stNewHassanL5, R5, L10 and R10 curves below are
                ' drawn in line type 1.
                s = UBound(sArrayJ)
                sArrayJ(s) = "lt" & 1
                ReDim Preserve sArrayJ(s + 1)
            End If
            '左側建物５階線
            For i = 0 To UBound(stNewHassanL5)
                ' These curve sets are written whether bMinashiLine is set or not. Only HeisaFlg 0
                ' is needed.
                For k = 0 To UBound(stNewHassanL5(i).stCarv)
                    px1 = stNewHassanL5(i).stCarv(k).stPoint.ptX
                    py1 = stNewHassanL5(i).stCarv(k).stPoint.ptY
                    px2 = stNewHassanL5(i).stCarv(k).enPoint.ptX
                    py2 = stNewHassanL5(i).stCarv(k).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next k
            Next i
            '右側建物5階線
            For i = 0 To UBound(stNewHassanR5)
                For k = 0 To UBound(stNewHassanR5(i).stCarv)
                    px1 = stNewHassanR5(i).stCarv(k).stPoint.ptX
                    py1 = stNewHassanR5(i).stCarv(k).stPoint.ptY
                    px2 = stNewHassanR5(i).stCarv(k).enPoint.ptX
                    py2 = stNewHassanR5(i).stCarv(k).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next k
            Next i

            '左側建物１０階線
            For i = 0 To UBound(stNewHassanL10)
                For k = 0 To UBound(stNewHassanL10(i).stCarv)
                    px1 = stNewHassanL10(i).stCarv(k).stPoint.ptX
                    py1 = stNewHassanL10(i).stCarv(k).stPoint.ptY
                    px2 = stNewHassanL10(i).stCarv(k).enPoint.ptX
                    py2 = stNewHassanL10(i).stCarv(k).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next k
            Next i

            '右側建物10階線
            For i = 0 To UBound(stNewHassanR10)
                For k = 0 To UBound(stNewHassanR10(i).stCarv)
                    px1 = stNewHassanR10(i).stCarv(k).stPoint.ptX
                    py1 = stNewHassanR10(i).stCarv(k).stPoint.ptY
                    px2 = stNewHassanR10(i).stCarv(k).enPoint.ptX
                    py2 = stNewHassanR10(i).stCarv(k).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                Next k
            Next i

            '平面図最外線

            For i = 0 To UBound(stNewHassanM5)
                ' Joins the start of the 5 m line to the start of the first segment of the
                ' matching left-side curve, but only when the gap is over 10 and under 1500.
                ' stNewHassanL5 is indexed with the stNewHassanM5 index, so it needs at least
                ' as many entries.
                px1 = stNewHassanM5(i).stLine(0).stPoint.ptX
                py1 = stNewHassanM5(i).stLine(0).stPoint.ptY
                px2 = stNewHassanL5(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanL5(i).stCarv(0).stPoint.ptY
                ' Both bounds are strict. A gap of 10 or less gets no joining line, and neither
                ' does a gap of 1500 or more. For a gap of 800 the joining line is written.
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i
            ' Joins the end of stLine(0) to the start of the right-side curve, under the same
            ' 10 to 1500 gap rule. stNewHassanR5 is indexed the same way.
            For i = 0 To UBound(stNewHassanM5)
                px1 = stNewHassanM5(i).stLine(0).enPoint.ptX
                py1 = stNewHassanM5(i).stLine(0).enPoint.ptY
                px2 = stNewHassanR5(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanR5(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i
            ' The end of stLine(1) is also joined to the start of stCarv(0) on the right side.
            For i = 0 To UBound(stNewHassanM5)
                px1 = stNewHassanM5(i).stLine(1).enPoint.ptX
                py1 = stNewHassanM5(i).stLine(1).enPoint.ptY
                px2 = stNewHassanR5(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanR5(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i

            ' The same joins for the 10 m lines, with stNewHassanL10 and stNewHassanR10
            ' indexed by the stNewHassanM10 index.
            For i = 0 To UBound(stNewHassanM10)
                px1 = stNewHassanM10(i).stLine(0).stPoint.ptX
                py1 = stNewHassanM10(i).stLine(0).stPoint.ptY
                px2 = stNewHassanL10(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanL10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i
            ' The second 10 m join links the end of stLine(0) to the start of the first right-side
            ' segment, under the same 10 to 1500 gap rule.
            For i = 0 To UBound(stNewHassanM10)
                px1 = stNewHassanM10(i).stLine(0).enPoint.ptX
                py1 = stNewHassanM10(i).stLine(0).enPoint.ptY
                px2 = stNewHassanR10(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanR10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i
            ' The third 10 m join links the end of stLine(1) to the same right-side start. Both
            ' lines of one entry can therefore be joined to one point.
            For i = 0 To UBound(stNewHassanM10)
                px1 = stNewHassanM10(i).stLine(1).enPoint.ptX
                py1 = stNewHassanM10(i).stLine(1).enPoint.ptY
                px2 = stNewHassanR10(i).stCarv(0).stPoint.ptX
                py2 = stNewHassanR10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) < 1500 And Math.Sqrt((px1 - px2) ^ 2 + (py1 - py2) ^ 2) > 10 Then
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next i

            ' This block is nested in HeisaFlg 0. It differs from the boundary distance block
            ' above in that each stNewHassanMM index is tested only against the line pair at the
            ' same index, not against every 5 m or 10 m line.
            If bRikauDstncWrite = True Then

                '移棟距離　第1種2施設
                For i = 0 To UBound(stNewHassanMM)
                    ' Entries whose start X is exactly 0 are skipped as empty. MM(i) is tested
                    ' against M5(i) and M10(i), so these arrays must be index-aligned.
                    If stNewHassanMM(i).stLine(0).stPoint.ptX <> 0 Then
                        px1 = stNewHassanMM(i).stLine(0).stPoint.ptX
                        py1 = stNewHassanMM(i).stLine(0).stPoint.ptY
                        px2 = stNewHassanMM(i).stLine(0).enPoint.ptX
                        py2 = stNewHassanMM(i).stLine(0).enPoint.ptY
                        ' Only stLine(0) of each stNewHassanMM entry gets dimensions. Its midpoint
                        ' dx1/dy1 is the base of both the 5000 and the 10000 dimension.
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        ' Probe from 4990 to 5010 out on the NormalVectorLC side. A hit on
                        ' either line of the matching 5 m entry draws the 5000 dimension.
                        ax3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 4990
                        ay3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 4990
                        ax4 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5010
                        ay4 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5010
                        JudgeHit = 0
                        ' Only the two lines of the same-index stNewHassanM5 entry are tested.
                        ' Either one crossing the probe is enough.
                        bx1 = stNewHassanM5(i).stLine(0).stPoint.ptX
                        by1 = stNewHassanM5(i).stLine(0).stPoint.ptY
                        bx2 = stNewHassanM5(i).stLine(0).enPoint.ptX
                        by2 = stNewHassanM5(i).stLine(0).enPoint.ptY
                        If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                            JudgeHit = 1
                        End If
                        bx1 = stNewHassanM5(i).stLine(1).stPoint.ptX
                        by1 = stNewHassanM5(i).stLine(1).stPoint.ptY
                        bx2 = stNewHassanM5(i).stLine(1).enPoint.ptX
                        by2 = stNewHassanM5(i).stLine(1).enPoint.ptY
                        If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                            JudgeHit = 1
                        End If
                        If JudgeHit = 1 Then
                            ' Unlike the boundary block, dx2/dy2 is computed only after a hit.
                            ' Before that, only the probe ends depend on the normal.
                            dx2 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5000
                            dy2 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5000
                            s = UBound(sArrayJ)
                            sArrayJ(s) = dx1 & " " & dy1 & " " & dx2 & " " & dy2
                            ReDim Preserve sArrayJ(s + 1)
                            pax = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            pay = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px3 = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py3 = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            px4 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            py4 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px5 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py5 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            s = UBound(sArrayJ)
                            sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                            ReDim Preserve sArrayJ(s + 1)
                            ' "5000" has 4 characters, so the quarter-width shift below equals
                            ' siTxtTypeW / iScale.
                            sMoji = "5000"
                            px0 = dx2 - dx1
                            py0 = dy2 - dy1
                            px7 = (dx1 + dx2) / 2
                            py7 = (dy1 + dy2) / 2
                            ax1 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtX
                            ay1 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtY
                            If px0 <= 0 And py0 < 0 Then
                                px0 *= -1
                                py0 *= -1
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                            ElseIf px0 > 0 And py0 < 0 Then
                                If Math.Abs(py0 / px0) > 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            ElseIf px0 < 0 And py0 >= 0 Then
                                If Math.Abs(py0 / px0) < 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            Else
                                px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            ReDim Preserve sArrayJ(s + 1)
                            sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px0 & " " & py0 & " " & """" & sMoji

                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ci " & dx2 & " " & dy2 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)

                        End If
                        ' dx1/dy1 still hold the segment midpoint; only dx2/dy2 were changed
                        ' above.
                        ax3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 9990
                        ay3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 9990
                        ax4 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 10010
                        ay4 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 10010
                        ' JudgeHit is reused and reset for the 10 m test, so the 5000 result above
                        ' has no effect on this one.
                        JudgeHit = 0
                        bx1 = stNewHassanM10(i).stLine(0).stPoint.ptX
                        by1 = stNewHassanM10(i).stLine(0).stPoint.ptY
                        bx2 = stNewHassanM10(i).stLine(0).enPoint.ptX
                        by2 = stNewHassanM10(i).stLine(0).enPoint.ptY
                        If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                            JudgeHit = 1
                        End If
                        bx1 = stNewHassanM10(i).stLine(1).stPoint.ptX
                        by1 = stNewHassanM10(i).stLine(1).stPoint.ptY
                        bx2 = stNewHassanM10(i).stLine(1).enPoint.ptX
                        by2 = stNewHassanM10(i).stLine(1).enPoint.ptY
                        If MyCal.JdgLineIntSec(ax3, ay3, ax4, ay4, bx1, by1, bx2, by2) = True Then
                            JudgeHit = 1
                        End If
                        If JudgeHit = 1 Then
                            ' The 10000 dimension starts twice the scaled text height along
                            ' the segment from the midpoint. This keeps it from lying on top
                            ' of the 5000 dimension, which starts at the midpoint itself.
                            ax1 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * siTxtTypeH / iScale * 2
                            ay1 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * siTxtTypeH / iScale * 2
                            ' ax2/ay2 is 10000 out from the shifted start on the NormalVectorLC
                            ' side, parallel to the 5000 dimension.
                            ax2 = ax1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 10000
                            ay2 = ay1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 10000
                            s = UBound(sArrayJ)
                            sArrayJ(s) = ax1 & " " & ay1 & " " & ax2 & " " & ay2
                            ReDim Preserve sArrayJ(s + 1)
                            pax = ax2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            pay = ay2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px3 = ax2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py3 = ay2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            px4 = ax1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                            py4 = ay1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                            px5 = ax1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                            py5 = ay1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                            s = UBound(sArrayJ)
                            sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                            ReDim Preserve sArrayJ(s + 1)
                            ' Five characters give a quarter-width shift of 1.25 × siTxtTypeW /
                            ' iScale. With 2.5 and 0.01 that is 312.5.
                            sMoji = "10000"
                            ' px6/py6 is the 10000-long dimension vector and serves as the text
                            ' direction. px7 starts at its middle.
                            px6 = ax2 - ax1
                            py6 = ay2 - ay1
                            px7 = (ax1 + ax2) / 2
                            py7 = (ay1 + ay2) / 2
                            ' ax1/ay1 holds a point at this stage. The direction unit
                            ' therefore goes into ax10/ay10 and the text vector into px6/py6.
                            ax10 = MyCal.AxisToUnitC(ax1, ay1, ax2, ay2).amtX
                            ay10 = MyCal.AxisToUnitC(ax1, ay1, ax2, ay2).amtY
                            If px6 <= 0 And py6 < 0 Then
                                px6 *= -1
                                py6 *= -1
                                px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                            ElseIf px6 > 0 And py6 < 0 Then
                                If Math.Abs(py6 / px6) > 1 Then
                                    px6 *= -1
                                    py6 *= -1
                                    px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            ElseIf px6 < 0 And py6 >= 0 Then
                                If Math.Abs(py6 / px6) < 1 Then
                                    px6 *= -1
                                    py6 *= -1
                                    px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                Else
                                    px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                End If
                            Else
                                px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            ReDim Preserve sArrayJ(s + 1)
                            sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px6 & " " & py6 & " " & """" & sMoji
                            s = UBound(sArrayJ)
                            ' Circles mark both ends of the 10000 dimension, at ax1/ay1 next to
                            ' the segment and at ax2/ay2 out from it.
                            sArrayJ(s) = "ci " & ax1 & " " & ay1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ci " & ax2 & " " & ay2 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                            ReDim Preserve sArrayJ(s + 1)
                        End If
                    End If
                Next
            End If
        End If

        '測定線
        If EnshowFlg = 0 Then

            ' Same π value as at the top; recomputing it changes nothing.
            PI = Math.Atan(1) * 4

            '５ｍ火災見立て線
            Radius = 5000
            ' arcCnt counts the 5 m corner arcs only. It is reset again before the 10 m pass.
            arcCnt = 0

            ' Draws an arc of radius Radius at each corner of the boundary. The centre is the
            ' end of boundary segment i. The arc runs from the direction of the start of 5 m
            ' line i+1 to the direction of the end of 5 m line i. stLineM and stLine5 must be
            ' index-aligned. The loop stops one short, and the closing corner from the last
            ' line to the first is handled after it.
            For i = 0 To UBound(stLine5) - 1
                ' dx1/dy1, the end of boundary segment i, is the arc centre. ax1/ay1 is the end of
                ' 5 m line i and ax2/ay2 the start of 5 m line i+1. Only their directions from the
                ' centre are used, and the radius comes from Radius.
                dx1 = stLineM(i).enPoint.ptX
                dy1 = stLineM(i).enPoint.ptY
                ax1 = stLine5(i).enPoint.ptX
                ay1 = stLine5(i).enPoint.ptY
                ax2 = stLine5(i + 1).stPoint.ptX
                ay2 = stLine5(i + 1).stPoint.ptY
                ' No arc is drawn when the two offset ends meet within 0.1 on both axes, or
                ' when either end is exactly (0,0), which is treated as an empty entry. All
                ' the work is in the Else branch.
                If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
                Else
                    ' Finds the direction of (ax1 - dx1, ay1 - dy1) in radians, in the range
                    ' -π to π. Within 0.1 of an axis it snaps to π/2, -π/2, 0 or π. Otherwise
                    ' the atan of the absolute slope is moved into the right quadrant. For
                    ' example, (-1, -1) gives π/4 - π = -3π/4, which is -135°.
                    If Math.Abs(ax1 - dx1) < 0.1 Then
                        ' Within 0.1 of the vertical through the centre, the direction snaps to
                        ' straight up or straight down instead of using Atan.
                        If ay1 > dy1 Then
                            Kakudo1 = PI * 0.5
                        ElseIf ay1 < dy1 Then
                            Kakudo1 = PI * (-0.5)
                        End If
                    ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                        If ax1 > dx1 Then
                            Kakudo1 = 0
                        ElseIf ax1 < dx1 Then
                            Kakudo1 = PI
                        End If
                    Else
                        ' Away from both axes, Atan of the absolute slope gives a value from 0 to
                        ' π/2, and the branches below move it into the right quadrant. For (3, 4)
                        ' from the centre it stays atan(4/3), about 0.927 radians (53.13°).
                        Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                        If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                            ' For (-3, 4) the angle becomes π - 0.927, about 2.214 radians
                            ' (126.87°).
                            Kakudo1 = PI - Kakudo1
                        ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                            ' For (3, -4) the angle becomes -0.927, about -53.13°.
                            Kakudo1 *= -1
                        ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                            Kakudo1 -= PI
                        End If
                    End If

                    ' The same direction calculation for the start of the next 5 m line, seen
                    ' from the same corner.
                    If Math.Abs(ax2 - dx1) < 0.1 Then
                        If ay2 > dy1 Then
                            Kakudo2 = PI * 0.5
                        ElseIf ay2 < dy1 Then
                            Kakudo2 = PI * (-0.5)
                        End If
                    ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                        If ax2 > dx1 Then
                            Kakudo2 = 0
                        ElseIf ax2 < dx1 Then
                            Kakudo2 = PI
                        End If
                    Else
                        Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                        If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                            Kakudo2 = PI - Kakudo2
                        ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                            Kakudo2 *= -1
                        ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                            Kakudo2 -= PI
                        End If
                    End If

                    ' The ci entry takes its angles in degrees, as the 0 to 360 full circles
                    ' elsewhere show.
                    Kakudo2 = MyCal.RadToDeg(Kakudo2)
                    ' Both angles are converted only after each one has its final radian value.
                    Kakudo1 = MyCal.RadToDeg(Kakudo1)
                    s = UBound(sArrayJ)
                    ' The start angle is Kakudo2 (start of the next line) and the end angle is
                    ' Kakudo1 (end of this line). The floor arcs further down pass the two
                    ' angles the other way round.
                    sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo2 & " " & Kakudo1
                    ReDim Preserve sArrayJ(s + 1)
                    ' Only corners that reach the Else branch are counted. A corner skipped
                    ' because its ends already meet, or because one end is empty, adds nothing.
                    arcCnt += 1
                End If
            Next

            ' Closing corner at the end of the last boundary segment, between the last 5 m
            ' line and the first. This treats the boundary as a closed loop.
            dx1 = stLineM(UBound(stLineM)).enPoint.ptX
            ' The centre comes from the last stLineM entry and the offset end from the last
            ' stLine5 entry. With aligned arrays of equal length, this is the corner between the
            ' last 5 m line and the first.
            dy1 = stLineM(UBound(stLineM)).enPoint.ptY
            ax1 = stLine5(UBound(stLine5)).enPoint.ptX
            ay1 = stLine5(UBound(stLine5)).enPoint.ptY
            ax2 = stLine5(0).stPoint.ptX
            ay2 = stLine5(0).stPoint.ptY
            ' The same skip test is used as inside the loop. If the last and first 5 m lines
            ' already meet, no closing arc is written.
            If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
            Else
                If Math.Abs(ax1 - dx1) < 0.1 Then
                    If ay1 > dy1 Then
                        Kakudo1 = PI * 0.5
                    ElseIf ay1 < dy1 Then
                        Kakudo1 = PI * (-0.5)
                    End If
                ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                    If ax1 > dx1 Then
                        Kakudo1 = 0
                    ElseIf ax1 < dx1 Then
                        Kakudo1 = PI
                    End If
                Else
                    Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                    If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                        Kakudo1 = PI - Kakudo1
                    ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                        Kakudo1 *= -1
                    ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                        Kakudo1 -= PI
                    End If
                End If

                If Math.Abs(ax2 - dx1) < 0.1 Then
                    If ay2 > dy1 Then
                        Kakudo2 = PI * 0.5
                    ElseIf ay2 < dy1 Then
                        Kakudo2 = PI * (-0.5)
                    End If
                ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                    If ax2 > dx1 Then
                        Kakudo2 = 0
                    ElseIf ax2 < dx1 Then
                        Kakudo2 = PI
                    End If
                Else
                    Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                    If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                        Kakudo2 = PI - Kakudo2
                    ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                        Kakudo2 *= -1
                    ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                        Kakudo2 -= PI
                    End If
                End If

                Kakudo2 = MyCal.RadToDeg(Kakudo2)
                Kakudo1 = MyCal.RadToDeg(Kakudo1)
                s = UBound(sArrayJ)
                ' The angle order is the same as in the loop. Kakudo2, the direction of the start
                ' of stLine5(0), comes first.
                sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo2 & " " & Kakudo1
                ReDim Preserve sArrayJ(s + 1)
                arcCnt += 1
            End If

            ' arcCnt counts the arcs written in this pass. Zero means no corner produced an arc.
            ' Only a notice is shown and the output is still written.
            If arcCnt = 0 Then
                ' This notice is shown after the 5 m pass and before the 10 m pass starts, so a
                ' run can show it twice.
                MessageBox.Show("測定線が正しく描画できていない可能性があります。" & vbCrLf & "開始位置を変えることで改善する場合があります。", "注意")
            End If

            '１０ｍ火災見立て線

            arcCnt = 0
            ' Second pass of the same arcs for the 10 m lines, with radius 10000. The counter
            ' is reset so its notice reflects this pass alone.
            Radius = 10000

            ' The 10 m pass pairs stLine10 with stLineM by index in the same way. stLine10 must
            ' therefore also be index-aligned with stLineM.
            For i = 0 To UBound(stLine10) - 1
                dx1 = stLineM(i).enPoint.ptX
                dy1 = stLineM(i).enPoint.ptY
                ax1 = stLine10(i).enPoint.ptX
                ay1 = stLine10(i).enPoint.ptY
                ax2 = stLine10(i + 1).stPoint.ptX
                ay2 = stLine10(i + 1).stPoint.ptY
                If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
                Else
                    If Math.Abs(ax1 - dx1) < 0.1 Then
                        If ay1 > dy1 Then
                            Kakudo1 = PI * 0.5
                        ElseIf ay1 < dy1 Then
                            Kakudo1 = PI * (-0.5)
                        End If
                    ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                        If ax1 > dx1 Then
                            Kakudo1 = 0
                        ElseIf ax1 < dx1 Then
                            Kakudo1 = PI
                        End If
                    Else
                        Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                        If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                            Kakudo1 = PI - Kakudo1
                        ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                            Kakudo1 *= -1
                        ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                            Kakudo1 -= PI
                        End If
                    End If

                    If Math.Abs(ax2 - dx1) < 0.1 Then
                        If ay2 > dy1 Then
                            Kakudo2 = PI * 0.5
                        ElseIf ay2 < dy1 Then
                            Kakudo2 = PI * (-0.5)
                        End If
                    ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                        If ax2 > dx1 Then
                            Kakudo2 = 0
                        ElseIf ax2 < dx1 Then
                            Kakudo2 = PI
                        End If
                    Else
                        Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                        If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                            Kakudo2 = PI - Kakudo2
                        ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                            Kakudo2 *= -1
                        ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                            Kakudo2 -= PI
                        End If
                    End If

                    Kakudo2 = MyCal.RadToDeg(Kakudo2)
                    Kakudo1 = MyCal.RadToDeg(Kakudo1)
                    s = UBound(sArrayJ)
                    sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo2 & " " & Kakudo1
                    ReDim Preserve sArrayJ(s + 1)
                    arcCnt += 1
                End If
            Next

            dx1 = stLineM(UBound(stLineM)).enPoint.ptX
            dy1 = stLineM(UBound(stLineM)).enPoint.ptY
            ax1 = stLine10(UBound(stLine10)).enPoint.ptX
            ay1 = stLine10(UBound(stLine10)).enPoint.ptY
            ax2 = stLine10(0).stPoint.ptX
            ay2 = stLine10(0).stPoint.ptY
            If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
            Else
                If Math.Abs(ax1 - dx1) < 0.1 Then
                    If ay1 > dy1 Then
                        Kakudo1 = PI * 0.5
                    ElseIf ay1 < dy1 Then
                        Kakudo1 = PI * (-0.5)
                    End If
                ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                    If ax1 > dx1 Then
                        Kakudo1 = 0
                    ElseIf ax1 < dx1 Then
                        Kakudo1 = PI
                    End If
                Else
                    Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                    If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                        Kakudo1 = PI - Kakudo1
                    ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                        Kakudo1 *= -1
                    ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                        Kakudo1 -= PI
                    End If
                End If

                If Math.Abs(ax2 - dx1) < 0.1 Then
                    If ay2 > dy1 Then
                        Kakudo2 = PI * 0.5
                    ElseIf ay2 < dy1 Then
                        Kakudo2 = PI * (-0.5)
                    End If
                ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                    If ax2 > dx1 Then
                        Kakudo2 = 0
                    ElseIf ax2 < dx1 Then
                        Kakudo2 = PI
                    End If
                Else
                    Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                    If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                        Kakudo2 = PI - Kakudo2
                    ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                        Kakudo2 *= -1
                    ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                        Kakudo2 -= PI
                    End If
                End If

                Kakudo2 = MyCal.RadToDeg(Kakudo2)
                Kakudo1 = MyCal.RadToDeg(Kakudo1)
                s = UBound(sArrayJ)
                sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo2 & " " & Kakudo1
                ReDim Preserve sArrayJ(s + 1)
                arcCnt += 1
            End If

            If arcCnt = 0 Then
                ' This notice covers the 10 m pass alone, because arcCnt was reset at its start.
                MessageBox.Show("測定線が正しく描画できていない可能性があります。" & vbCrLf & "開始位置を変えることで改善する場合があります。", "注意")
            End If

        End If

        '寸法線・距離数値

        If EnshowFlg = 0 Then

            '５ｍ火災見立て線

            For i = 0 To UBound(stLine5)
                ' Labels are written for every non-empty 5 m line. Unlike the dimensions, they do
                ' not need bRikauDstncWrite; EnshowFlg 0 is enough.
                px1 = stLine5(i).stPoint.ptX
                py1 = stLine5(i).stPoint.ptY
                px2 = stLine5(i).enPoint.ptX
                py2 = stLine5(i).enPoint.ptY

                ' An all-zero entry gets no label.
                If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                Else
                    ' pax/pay, the segment vector, is both the input to the flip rule and the text
                    ' direction written into the entry.
                    pax = px2 - px1
                    pay = py2 - py1
                    dx1 = (px1 + px2) / 2
                    dy1 = (py1 + py2) / 2
                    ' Uses the same direction flip as the dimension text, but with strict
                    ' comparisons. A straight-down segment (pax = 0, pay < 0) therefore keeps
                    ' its downward direction here. The label sits at the midpoint with no
                    ' width offset.
                    If pax < 0 And pay < 0 Then
                        ' For example, a 5 m line from (5000, 3000) to (1000, 0) gives (-4000,
                        ' -3000) and is written as (4000, 3000).
                        pax *= -1
                        pay *= -1
                    ElseIf pax > 0 And pay < 0 Then
                        ' For (1000, -3000) the ratio is 3, so the vector becomes (-1000, 3000).
                        ' For (3000, -1000) the ratio is 1/3, and the vector is kept.
                        If Math.Abs(pay / pax) > 1 Then
                            pax *= -1
                            pay *= -1
                        End If
                    ElseIf pax < 0 And pay > 0 Then
                        ' Because pay > 0 is strict here, a vector straight to the left (pay = 0)
                        ' is kept by this rule, while the dimension-text rule flips it.
                        If Math.Abs(pay / pax) < 1 Then
                            pax *= -1
                            pay *= -1
                        End If
                    End If
                    s = UBound(sArrayJ)
                    ' The label "5m" is fixed text; it does not depend on the segment length.
                    sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "5m"
                    ReDim Preserve sArrayJ(s + 1)
                End If

            Next i

            ' The stNewHassanM5 lines are labelled the same way, one loop for each of their
            ' two lines.
            If HeisaFlg = 0 Then
                '火災見立て線5m寸法
                For i = 0 To UBound(stNewHassanM5)
                    px1 = stNewHassanM5(i).stLine(0).stPoint.ptX
                    py1 = stNewHassanM5(i).stLine(0).stPoint.ptY
                    px2 = stNewHassanM5(i).stLine(0).enPoint.ptX
                    py2 = stNewHassanM5(i).stLine(0).enPoint.ptY

                    If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                    Else
                        pax = px2 - px1
                        pay = py2 - py1
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        If pax < 0 And pay < 0 Then
                            pax *= -1
                            pay *= -1
                        ElseIf pax > 0 And pay < 0 Then
                            If Math.Abs(pay / pax) > 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        ElseIf pax < 0 And pay > 0 Then
                            If Math.Abs(pay / pax) < 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        End If
                        s = UBound(sArrayJ)
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "5m"
                        ReDim Preserve sArrayJ(s + 1)
                    End If

                Next i
                ' The second loop labels the stLine(1) lines after every stLine(0) label has been
                ' written.
                For i = 0 To UBound(stNewHassanM5)
                    px1 = stNewHassanM5(i).stLine(1).stPoint.ptX
                    py1 = stNewHassanM5(i).stLine(1).stPoint.ptY
                    px2 = stNewHassanM5(i).stLine(1).enPoint.ptX
                    py2 = stNewHassanM5(i).stLine(1).enPoint.ptY

                    If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                    Else
                        pax = px2 - px1
                        pay = py2 - py1
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        If pax < 0 And pay < 0 Then
                            pax *= -1
                            pay *= -1
                        ElseIf pax > 0 And pay < 0 Then
                            If Math.Abs(pay / pax) > 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        ElseIf pax < 0 And pay > 0 Then
                            If Math.Abs(pay / pax) < 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        End If
                        s = UBound(sArrayJ)
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "5m"
                        ReDim Preserve sArrayJ(s + 1)
                    End If

                Next i
            End If

            '１０ｍ火災見立て線寸法

            For i = 0 To UBound(stLine10)
                ' The 10 m labels also run for every HeisaFlg value, after all the 5 m labels.
                px1 = stLine10(i).stPoint.ptX
                py1 = stLine10(i).stPoint.ptY
                px2 = stLine10(i).enPoint.ptX
                py2 = stLine10(i).enPoint.ptY

                If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                Else
                    pax = px2 - px1
                    pay = py2 - py1
                    dx1 = (px1 + px2) / 2
                    dy1 = (py1 + py2) / 2
                    If pax < 0 And pay < 0 Then
                        pax *= -1
                        pay *= -1
                    ElseIf pax > 0 And pay < 0 Then
                        If Math.Abs(pay / pax) > 1 Then
                            pax *= -1
                            pay *= -1
                        End If
                    ElseIf pax < 0 And pay > 0 Then
                        If Math.Abs(pay / pax) < 1 Then
                            pax *= -1
                            pay *= -1
                        End If
                    End If
                    s = UBound(sArrayJ)
                    ' The label "10m" is fixed text, placed at the midpoint with the same
                    ' direction flip.
                    sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "10m"
                    ReDim Preserve sArrayJ(s + 1)
                End If

            Next i

            ' EnshowFlg is already 0 inside this block, so only HeisaFlg decides here.
            If HeisaFlg = 0 And EnshowFlg = 0 Then
                '火災見立て線10m寸法
                For i = 0 To UBound(stNewHassanM10)
                    px1 = stNewHassanM10(i).stLine(0).stPoint.ptX
                    py1 = stNewHassanM10(i).stLine(0).stPoint.ptY
                    px2 = stNewHassanM10(i).stLine(0).enPoint.ptX
                    py2 = stNewHassanM10(i).stLine(0).enPoint.ptY

                    If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                    Else
                        pax = px2 - px1
                        pay = py2 - py1
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        If pax < 0 And pay < 0 Then
                            pax *= -1
                            pay *= -1
                        ElseIf pax > 0 And pay < 0 Then
                            If Math.Abs(pay / pax) > 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        ElseIf pax < 0 And pay > 0 Then
                            If Math.Abs(pay / pax) < 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        End If
                        s = UBound(sArrayJ)
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "10m"
                        ReDim Preserve sArrayJ(s + 1)
                    End If

                Next i

                For i = 0 To UBound(stNewHassanM10)
                    px1 = stNewHassanM10(i).stLine(1).stPoint.ptX
                    py1 = stNewHassanM10(i).stLine(1).stPoint.ptY
                    px2 = stNewHassanM10(i).stLine(1).enPoint.ptX
                    py2 = stNewHassanM10(i).stLine(1).enPoint.ptY

                    If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                    Else
                        pax = px2 - px1
                        pay = py2 - py1
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        If pax < 0 And pay < 0 Then
                            pax *= -1
                            pay *= -1
                        ElseIf pax > 0 And pay < 0 Then
                            If Math.Abs(pay / pax) > 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        ElseIf pax < 0 And pay > 0 Then
                            If Math.Abs(pay / pax) < 1 Then
                                pax *= -1
                                pay *= -1
                            End If
                        End If
                        s = UBound(sArrayJ)
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & "10m"
                        ReDim Preserve sArrayJ(s + 1)
                    End If

                Next i
            End If
        End If

        'みなし境界線作図

        If EnshowFlg = 0 Then
            ' みなし labels need EnshowFlg 0, bMinashiLine and bMinashiName together. HeisaFlg then
            ' picks the stLineM set or the stNewHassanMM set.
            If bMinashiLine = True And bMinashiName = True Then

                If HeisaFlg = 1 Then

                    For i = 0 To UBound(stLineM)
                        px1 = stLineM(i).stPoint.ptX
                        py1 = stLineM(i).stPoint.ptY
                        px2 = stLineM(i).enPoint.ptX
                        py2 = stLineM(i).enPoint.ptY
                        ' Flg is reset for each boundary segment and set by any matching original
                        ' line. Every OrgnLine entry is checked, even after a match.
                        Flg = 0
                        ' A みなし segment is not labelled when it matches an original line end
                        ' to end, with each coordinate within 1. Starts are compared with
                        ' starts and ends with ends, so the same segment stored reversed does
                        ' not match.
                        For j = 0 To UBound(OrgnLine)
                            ' TextIn sets OrgnLine to the stLine array it filled from the segment
                            ' records of the input file. A boundary segment that repeats one of
                            ' those records therefore gets no label.
                            dx1 = OrgnLine(j).stPoint.ptX
                            dy1 = OrgnLine(j).stPoint.ptY
                            dx2 = OrgnLine(j).enPoint.ptX
                            dy2 = OrgnLine(j).enPoint.ptY
                            ' For example, a boundary segment (0,0)-(5000,0) matches an original
                            ' (0.4,0)-(5000.6,0), because every difference is under 1.
                            If Math.Abs(px1 - dx1) < 1 And Math.Abs(py1 - dy1) < 1 And Math.Abs(px2 - dx2) < 1 And Math.Abs(py2 - dy2) < 1 Then
                                Flg = 1
                            End If
                        Next

                        If Flg = 0 Then
                            ' All-zero segments get no label, even when no original line matched.
                            If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                            Else
                                pax = px2 - px1
                                pay = py2 - py1
                                dx1 = (px1 + px2) / 2
                                dy1 = (py1 + py2) / 2
                                ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                                ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY
                                ' The offset here is half the text width rather than a
                                ' quarter. "みなし境界線" has 6 characters, giving 3 × siTxtTypeW /
                                ' iScale.
                                sMoji = "みなし境界線"
                                If pax <= 0 And pay < 0 Then
                                    pax *= -1
                                    pay *= -1
                                    ' With siTxtTypeW 2.5 and iScale 0.01, half of 6 × 2.5 / 0.01
                                    ' is 750, moved along the segment direction from before any
                                    ' flip.
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                ElseIf pax > 0 And pay < 0 Then
                                    If Math.Abs(pay / pax) > 1 Then
                                        pax *= -1
                                        pay *= -1
                                        dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                        dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    Else
                                        dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                        dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    End If
                                ElseIf pax < 0 And pay >= 0 Then
                                    If Math.Abs(pay / pax) < 1 Then
                                        pax *= -1
                                        pay *= -1
                                        dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                        dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    Else
                                        dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                        dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    End If
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                                s = UBound(sArrayJ)
                                ' The text direction written is the flipped segment vector pax/pay
                                ' at its full length. The anchor stays on the segment line,
                                ' shifted only along it.
                                sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & sMoji
                                ReDim Preserve sArrayJ(s + 1)
                            End If
                        End If

                    Next
                End If

                ' On the HeisaFlg 0 side no OrgnLine match is made, so every non-empty
                ' stNewHassanMM line gets the label.
                If HeisaFlg = 0 Then

                    '第1種２施設線名称

                    For i = 0 To UBound(stNewHassanMM)
                        ' Both lines of each stNewHassanMM entry are labelled, all stLine(0) lines
                        ' first.
                        px1 = stNewHassanMM(i).stLine(0).stPoint.ptX
                        py1 = stNewHassanMM(i).stLine(0).stPoint.ptY
                        px2 = stNewHassanMM(i).stLine(0).enPoint.ptX
                        py2 = stNewHassanMM(i).stLine(0).enPoint.ptY

                        If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                        Else
                            pax = px2 - px1
                            pay = py2 - py1
                            dx1 = (px1 + px2) / 2
                            dy1 = (py1 + py2) / 2
                            ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                            ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY
                            sMoji = "みなし境界線"
                            If pax <= 0 And pay < 0 Then
                                pax *= -1
                                pay *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            ElseIf pax > 0 And pay < 0 Then
                                If Math.Abs(pay / pax) > 1 Then
                                    pax *= -1
                                    pay *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            ElseIf pax < 0 And pay >= 0 Then
                                If Math.Abs(pay / pax) < 1 Then
                                    pax *= -1
                                    pay *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & sMoji
                            ReDim Preserve sArrayJ(s + 1)
                        End If

                    Next

                    For i = 0 To UBound(stNewHassanMM)
                        px1 = stNewHassanMM(i).stLine(1).stPoint.ptX
                        py1 = stNewHassanMM(i).stLine(1).stPoint.ptY
                        px2 = stNewHassanMM(i).stLine(1).enPoint.ptX
                        py2 = stNewHassanMM(i).stLine(1).enPoint.ptY

                        If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                        Else
                            pax = px2 - px1
                            pay = py2 - py1
                            dx1 = (px1 + px2) / 2
                            dy1 = (py1 + py2) / 2
                            ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                            ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY
                            sMoji = "みなし境界線"
                            If pax <= 0 And pay < 0 Then
                                pax *= -1
                                pay *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            ElseIf pax > 0 And pay < 0 Then
                                If Math.Abs(pay / pax) > 1 Then
                                    pax *= -1
                                    pay *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            ElseIf pax < 0 And pay >= 0 Then
                                If Math.Abs(pay / pax) < 1 Then
                                    pax *= -1
                                    pay *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & sMoji
                            ReDim Preserve sArrayJ(s + 1)
                        End If

                    Next

                End If

            End If
        End If

        '前面道路線　里道・水路　中心線名称
        If bRoadWideWrite = True Then

            '里道・水路作図
            For i = 0 To UBound(stRoadOppLine)
                ' An entry whose start X is exactly 0 is treated as empty and skipped.
                If stRoadOppLine(i).stPoint.ptX <> 0 Then
                    ' These lines get no label and no line-type switch. Every switch to 6 above is
                    ' followed by a switch back, so they are drawn in line type 1.
                    px1 = stRoadOppLine(i).stPoint.ptX
                    py1 = stRoadOppLine(i).stPoint.ptY
                    px2 = stRoadOppLine(i).enPoint.ptX
                    py2 = stRoadOppLine(i).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)
                End If
            Next

            '道路幅員線作図
            For i = 0 To UBound(stRoadWideLine)
                ' Each non-empty width line is written, then labelled with its rounded length,
                ' then marked with two end circles.
                If stRoadWideLine(i).stPoint.ptX <> 0 Then
                    px1 = stRoadWideLine(i).stPoint.ptX
                    py1 = stRoadWideLine(i).stPoint.ptY
                    px2 = stRoadWideLine(i).enPoint.ptX
                    py2 = stRoadWideLine(i).enPoint.ptY
                    s = UBound(sArrayJ)
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)

                    ' The length is rounded to a whole number for the label. Math.Round rounds
                    ' halves to even, so 4000.5 gives 4000 and 4001.5 gives 4002.
                    RoadWide = Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2)
                    RoadWide = Math.Round(RoadWide, 0)

                    ' pax/pay is the width-line vector. It feeds the flip rule and is written as
                    ' the text direction.
                    pax = px2 - px1
                    pay = py2 - py1


                    dx1 = (px1 + px2) / 2
                    dy1 = (py1 + py2) / 2
                    ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                    ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY
                    If pax <= 0 And pay < 0 Then
                        pax *= -1
                        pay *= -1
                        ' The offset uses the character count of the rounded width, so 4000
                        ' counts as 4 characters.
                        dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                        dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                    ElseIf pax > 0 And pay < 0 Then
                        If Math.Abs(pay / pax) > 1 Then
                            pax *= -1
                            pay *= -1
                            dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                            dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                        Else
                            ' For a width of 4000 with siTxtTypeW 2.5 and iScale 0.01, the shift
                            ' is 4 × 2.5 / 0.01 / 4 = 250.
                            dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                        End If
                    ElseIf pax < 0 And pay >= 0 Then
                        If Math.Abs(pay / pax) < 1 Then
                            pax *= -1
                            pay *= -1
                            dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                            dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2
                        Else
                            dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                            dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                        End If
                    Else
                        dx1 += ax1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                        dy1 += ay1 * (Len(RoadWide.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                    End If

                    s = UBound(sArrayJ)
                    ReDim Preserve sArrayJ(s + 1)
                    ' The label is the bare number with no unit, for example "4000".
                    sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & RoadWide
                    s = UBound(sArrayJ)
                    ' The end circles mark the ends of the width line itself, not the text.
                    sArrayJ(s) = "ci " & px1 & " " & py1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                    ReDim Preserve sArrayJ(s + 1)
                    s = UBound(sArrayJ)
                    sArrayJ(s) = "ci " & px2 & " " & py2 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                    ReDim Preserve sArrayJ(s + 1)

                End If
            Next
        End If

        '道路中心線 道路中心線部分――――――――――――――――――――――――――――――――
        If bRoadCntrWrite = True Then
            ' An unallocated stRoadCntr skips the whole block, including the "lt6" switch.
            If stRoadCntr Is Nothing = False Then
                '道路中心線作図
                s = UBound(sArrayJ)
                ' Centre lines and their labels use line type 6. No switch back to 1 follows,
                ' and the entry after this block sets 6 again anyway.
                sArrayJ(s) = "lt" & 6
                ReDim Preserve sArrayJ(s + 1)

                '道路中心線
                For i = 0 To UBound(stRoadCntr)
                    ' Each centre line is written and then labelled, so a line entry is followed
                    ' directly by its own label entry.
                    px1 = stRoadCntr(i).stPoint.ptX
                    py1 = stRoadCntr(i).stPoint.ptY
                    px2 = stRoadCntr(i).enPoint.ptX
                    py2 = stRoadCntr(i).enPoint.ptY
                    s = UBound(sArrayJ)
                    ' Written before the zero check, so an all-zero entry still produces a "0
                    ' 0 0 0" line; only its label is skipped.
                    sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                    ReDim Preserve sArrayJ(s + 1)

                    If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                    Else
                        pax = px2 - px1
                        pay = py2 - py1
                        dx1 = (px1 + px2) / 2
                        dy1 = (py1 + py2) / 2
                        ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                        ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY
                        ' Has 5 characters, so the anchor moves 2.5 × siTxtTypeW / iScale.
                        sMoji = "道路中心線"
                        If pax <= 0 And pay < 0 Then
                            pax *= -1
                            pay *= -1
                            dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                        ElseIf pax > 0 And pay < 0 Then
                            If Math.Abs(pay / pax) > 1 Then
                                pax *= -1
                                pay *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                        ElseIf pax < 0 And pay >= 0 Then
                            If Math.Abs(pay / pax) < 1 Then
                                pax *= -1
                                pay *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                        Else
                            dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                        End If

                        s = UBound(sArrayJ)
                        ' With siTxtTypeW 2.5 and iScale 0.01, the shift is 5 × 2.5 / 0.01 / 2 =
                        ' 625 along the segment.
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & pax & " " & pay & " " & """" & sMoji
                        ReDim Preserve sArrayJ(s + 1)

                    End If
                Next i
            End If
        End If

        ' Line type 6 applies from here on. For EnshowFlg 0 nothing else is drawn before the
        ' trailer sets it back to 1.
        s = UBound(sArrayJ)
        sArrayJ(s) = "lt" & 6
        ReDim Preserve sArrayJ(s + 1)

        '２階・５階以上

        If EnshowFlg = 1 Then

            ' The upper-floor lines are written only for EnshowFlg 1, in line type 6 from the
            ' entry above.
            If stLineER3 Is Nothing = False Then

                ' Arrays with a single entry (UBound 0) are skipped, as well as Nothing.
                If UBound(stLineER3) >= 1 Then

                    '５ｍ境界線２階      - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    For i = 0 To UBound(stLineER3)
                        ' stLineER3 lines are written with no zero check, so an all-zero entry
                        ' becomes "0 0 0 0".
                        px1 = stLineER3(i).stPoint.ptX
                        py1 = stLineER3(i).stPoint.ptY
                        px2 = stLineER3(i).enPoint.ptX
                        py2 = stLineER3(i).enPoint.ptY
                        s = UBound(sArrayJ)
                        sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                        ReDim Preserve sArrayJ(s + 1)
                    Next i

                End If

            End If

            If stLineER5 Is Nothing = False Then
                If UBound(stLineER5) >= 1 Then
                    '９．９ｍ境界線        - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    For i = 0 To UBound(stLineER5)
                        ' stLineER5 lines follow in the same form and the same line type.
                        px1 = stLineER5(i).stPoint.ptX
                        py1 = stLineER5(i).stPoint.ptY
                        px2 = stLineER5(i).enPoint.ptX
                        py2 = stLineER5(i).enPoint.ptY
                        s = UBound(sArrayJ)
                        sArrayJ(s) = px1 & " " & py1 & " " & px2 & " " & py2
                        ReDim Preserve sArrayJ(s + 1)
                    Next i
                End If
            End If

            PI = Math.Atan(1) * 4
            '３ｍ見立て２階
            If stLineE3 Is Nothing = False Then
                If UBound(stLineE3) >= 1 Then
                    ' Radius of the corner arcs for the 3 m lines.
                    Radius = 3000

                    arcCnt = 0
                    ' Every edge is visited, including the last, whose corner pairs it with edge
                    ' 0. This loop therefore needs no separate closing step, unlike the plan-view
                    ' passes.
                    For i = 0 To UBound(stLineE3)
                        ' An arc at corner i is drawn unless both the EndPnt flag of edge i
                        ' and the StrPnt flag of edge i+1 are False. The last edge pairs with
                        ' edge 0. stEdgBrdr3 must be index-aligned with stLineE3.
                        KouzouUmu = 1
                        If i <> UBound(stLineE3) Then
                            ' For example, with EndPnt False on edge 2 and StrPnt False on edge 3,
                            ' corner 2 gets no arc. If either flag is True, it gets one.
                            If stEdgBrdr3(i).EndPnt = False And stEdgBrdr3(i + 1).StrPnt = False Then
                                KouzouUmu = 0
                            End If
                        Else
                            If stEdgBrdr3(UBound(stLineE3)).EndPnt = False And stEdgBrdr3(0).StrPnt = False Then
                                KouzouUmu = 0
                            End If
                        End If

                        ' Reset so that an angle no branch assigns reads as 0. Both angles at
                        ' 0 is the skip condition below.
                        Kakudo1 = 0
                        Kakudo2 = 0

                        If KouzouUmu = 1 Then
                            ' The last two indexes are spelled out so that the next edge and
                            ' the one after wrap to 0 and 1 instead of running past the end.
                            ' For every other index they are simply i+1 and i+2. The centre is
                            ' taken from stLineE at the matching index, which assumes stLineE
                            ' has the same upper bound as stLineE3.
                            If i = UBound(stLineE3) - 1 Then
                                ' For example, with four edges (UBound 3), corner 2 takes edge 3
                                ' as the next edge and edge 0 as the one after it. Corner 3 takes
                                ' edges 0 and 1. The UBound >= 1 test above means index 1 always
                                ' exists.
                                dx1 = stLineE(UBound(stLineE) - 1).enPoint.ptX
                                dy1 = stLineE(UBound(stLineE) - 1).enPoint.ptY
                                ax1 = stLineE3(UBound(stLineE3) - 1).enPoint.ptX
                                ay1 = stLineE3(UBound(stLineE3) - 1).enPoint.ptY
                                ax2 = stLineE3(UBound(stLineE3)).stPoint.ptX
                                ay2 = stLineE3(UBound(stLineE3)).stPoint.ptY
                                bx1 = stLineE3(0).stPoint.ptX
                                by1 = stLineE3(0).stPoint.ptY
                            ElseIf i = UBound(stLineE3) Then
                                dx1 = stLineE(UBound(stLineE)).enPoint.ptX
                                dy1 = stLineE(UBound(stLineE)).enPoint.ptY
                                ax1 = stLineE3(UBound(stLineE3)).enPoint.ptX
                                ay1 = stLineE3(UBound(stLineE3)).enPoint.ptY
                                ax2 = stLineE3(0).stPoint.ptX
                                ay2 = stLineE3(0).stPoint.ptY
                                bx1 = stLineE3(1).stPoint.ptX
                                by1 = stLineE3(1).stPoint.ptY
                            Else
                                dx1 = stLineE(i).enPoint.ptX
                                dy1 = stLineE(i).enPoint.ptY
                                ax1 = stLineE3(i).enPoint.ptX
                                ay1 = stLineE3(i).enPoint.ptY
                                ax2 = stLineE3(i + 1).stPoint.ptX
                                ay2 = stLineE3(i + 1).stPoint.ptY
                                bx1 = stLineE3(i + 2).stPoint.ptX
                                by1 = stLineE3(i + 2).stPoint.ptY
                            End If

                            ' Continue For here also skips the arcCnt count.
                            If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
                                Continue For
                            ElseIf Math.Abs(ax1 - dx1) < 0.1 Then
                                If ay1 > dy1 Then
                                    Kakudo1 = PI * 0.5
                                ElseIf ay1 < dy1 Then
                                    Kakudo1 = PI * (-0.5)
                                End If
                            ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                                If ax1 > dx1 Then
                                    Kakudo1 = 0
                                ElseIf ax1 < dx1 Then
                                    Kakudo1 = PI
                                End If
                            Else
                                ' Kakudo1 is the direction from the corner to the end of offset
                                ' edge i. It is found with the same quadrant rule as the plan-view
                                ' arcs.
                                Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                                If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                                    Kakudo1 = PI - Kakudo1
                                ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                                    Kakudo1 *= -1
                                ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                                    Kakudo1 -= PI
                                End If
                            End If

                            ' If the next line starts on the centre itself (within 0.0001),
                            ' that start gives no direction. The start of the line after it,
                            ' bx1/by1, is used instead.
                            If (Math.Abs(ax2 - dx1) < 0.0001 And Math.Abs(ay2 - dy1) < 0.0001) Then
                                ' For example, if edge i+1 starts exactly on the corner and edge
                                ' i+2 starts at (cx, cy + 3000), Kakudo2 becomes π/2.
                                If Math.Abs(bx1 - dx1) < 0.1 Then
                                    If by1 > dy1 Then
                                        Kakudo2 = PI * 0.5
                                    ElseIf by1 < dy1 Then
                                        Kakudo2 = PI * (-0.5)
                                    End If
                                ElseIf Math.Abs(by1 - dy1) < 0.1 Then
                                    If bx1 > dx1 Then
                                        Kakudo2 = 0
                                    ElseIf bx1 < dx1 Then
                                        Kakudo2 = PI
                                    End If
                                Else
                                    Kakudo2 = Math.Abs(Math.Atan((by1 - dy1) / (bx1 - dx1)))
                                    If bx1 - dx1 < 0 And by1 - dy1 >= 0 Then
                                        Kakudo2 = PI - Kakudo2
                                    ElseIf bx1 - dx1 >= 0 And by1 - dy1 < 0 Then
                                        Kakudo2 *= -1
                                    ElseIf bx1 - dx1 < 0 And by1 - dy1 < 0 Then
                                        Kakudo2 -= PI
                                    End If
                                End If
                            ElseIf Math.Abs(ax2 - dx1) < 0.1 Then
                                If ay2 > dy1 Then
                                    Kakudo2 = PI * 0.5
                                ElseIf ay2 < dy1 Then
                                    Kakudo2 = PI * (-0.5)
                                End If
                            ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                                If ax2 > dx1 Then
                                    Kakudo2 = 0
                                ElseIf ax2 < dx1 Then
                                    Kakudo2 = PI
                                End If
                            Else
                                Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                                If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                                    Kakudo2 = PI - Kakudo2
                                ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                                    Kakudo2 *= -1
                                ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                                    Kakudo2 -= PI
                                End If
                            End If

                            Kakudo2 = MyCal.RadToDeg(Kakudo2)
                            Kakudo1 = MyCal.RadToDeg(Kakudo1)
                            ' Both angles exactly 0 means no arc is written. This includes the
                            ' case where both directions lie along +x.
                            If Kakudo1 = 0 And Kakudo2 = 0 Then

                            Else
                                s = UBound(sArrayJ)
                                ' Angles are passed as Kakudo1 then Kakudo2, the reverse of
                                ' the plan-view arcs.
                                sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo1 & " " & Kakudo2
                                ReDim Preserve sArrayJ(s + 1)
                                arcCnt += 1
                            End If
                        End If
                    Next

                End If
            End If
            arcCnt = 0
            If stLineE5 Is Nothing = False Then
                If UBound(stLineE5) >= 1 Then
                    ' Radius of the corner arcs for the stLineE5 lines.
                    Radius = 5000

                    ' Same corner arcs as the 3 m pass, using stLineE5, stEdgBrdr5 and radius
                    ' 5000. stLineE must again share the upper bound.
                    For i = 0 To UBound(stLineE5)
                        KouzouUmu = 1
                        If i <> UBound(stLineE5) Then
                            If stEdgBrdr5(i).EndPnt = False And stEdgBrdr5(i + 1).StrPnt = False Then
                                KouzouUmu = 0
                            End If
                        Else
                            If stEdgBrdr5(UBound(stLineE5)).EndPnt = False And stEdgBrdr5(0).StrPnt = False Then
                                KouzouUmu = 0
                            End If
                        End If

                        Kakudo1 = 0
                        Kakudo2 = 0

                        If KouzouUmu = 1 Then
                            ' The wrap-around indexes work as in the 3 m pass. Corner UBound-1
                            ' uses edge 0 as the one after next, and the last corner uses edges 0
                            ' and 1.
                            If i = UBound(stLineE5) - 1 Then
                                dx1 = stLineE(UBound(stLineE) - 1).enPoint.ptX
                                dy1 = stLineE(UBound(stLineE) - 1).enPoint.ptY
                                ax1 = stLineE5(UBound(stLineE5) - 1).enPoint.ptX
                                ay1 = stLineE5(UBound(stLineE5) - 1).enPoint.ptY
                                ax2 = stLineE5(UBound(stLineE5)).stPoint.ptX
                                ay2 = stLineE5(UBound(stLineE5)).stPoint.ptY
                                bx1 = stLineE5(0).stPoint.ptX
                                by1 = stLineE5(0).stPoint.ptY
                            ElseIf i = UBound(stLineE5) Then
                                dx1 = stLineE(UBound(stLineE)).enPoint.ptX
                                dy1 = stLineE(UBound(stLineE)).enPoint.ptY
                                ax1 = stLineE5(UBound(stLineE5)).enPoint.ptX
                                ay1 = stLineE5(UBound(stLineE5)).enPoint.ptY
                                ax2 = stLineE5(0).stPoint.ptX
                                ay2 = stLineE5(0).stPoint.ptY
                                bx1 = stLineE5(1).stPoint.ptX
                                by1 = stLineE5(1).stPoint.ptY
                            Else
                                dx1 = stLineE(i).enPoint.ptX
                                dy1 = stLineE(i).enPoint.ptY
                                ax1 = stLineE5(i).enPoint.ptX
                                ay1 = stLineE5(i).enPoint.ptY
                                ax2 = stLineE5(i + 1).stPoint.ptX
                                ay2 = stLineE5(i + 1).stPoint.ptY
                                bx1 = stLineE5(i + 2).stPoint.ptX
                                by1 = stLineE5(i + 2).stPoint.ptY
                            End If
                            If (Math.Abs(ax1 - ax2) < 0.1 And Math.Abs(ay1 - ay2) < 0.1) Or (ax1 = 0 And ay1 = 0) Or (ax2 = 0 And ay2 = 0) Then
                                Continue For
                            ElseIf Math.Abs(ax1 - dx1) < 0.1 Then
                                If ay1 > dy1 Then
                                    Kakudo1 = PI * 0.5
                                ElseIf ay1 < dy1 Then
                                    Kakudo1 = PI * (-0.5)
                                End If
                            ElseIf Math.Abs(ay1 - dy1) < 0.1 Then
                                If ax1 > dx1 Then
                                    Kakudo1 = 0
                                ElseIf ax1 < dx1 Then
                                    Kakudo1 = PI
                                End If
                            Else
                                Kakudo1 = Math.Abs(Math.Atan((ay1 - dy1) / (ax1 - dx1)))
                                If ax1 - dx1 < 0 And ay1 - dy1 >= 0 Then
                                    Kakudo1 = PI - Kakudo1
                                ElseIf ax1 - dx1 >= 0 And ay1 - dy1 < 0 Then
                                    Kakudo1 *= -1
                                ElseIf ax1 - dx1 < 0 And ay1 - dy1 < 0 Then
                                    Kakudo1 -= PI
                                End If
                            End If

                            ' The 0.0001 test is far tighter than the 0.1 snap tests, so only a
                            ' start lying practically on the corner switches to bx1/by1.
                            If (Math.Abs(ax2 - dx1) < 0.0001 And Math.Abs(ay2 - dy1) < 0.0001) Then
                                If Math.Abs(bx1 - dx1) < 0.1 Then
                                    If by1 > dy1 Then
                                        Kakudo2 = PI * 0.5
                                    ElseIf by1 < dy1 Then
                                        Kakudo2 = PI * (-0.5)
                                    End If
                                ElseIf Math.Abs(by1 - dy1) < 0.1 Then
                                    If bx1 > dx1 Then
                                        Kakudo2 = 0
                                    ElseIf bx1 < dx1 Then
                                        Kakudo2 = PI
                                    End If
                                Else
                                    Kakudo2 = Math.Abs(Math.Atan((by1 - dy1) / (bx1 - dx1)))
                                    If bx1 - dx1 < 0 And by1 - dy1 >= 0 Then
                                        Kakudo2 = PI - Kakudo2
                                    ElseIf bx1 - dx1 >= 0 And by1 - dy1 < 0 Then
                                        Kakudo2 *= -1
                                    ElseIf bx1 - dx1 < 0 And by1 - dy1 < 0 Then
                                        Kakudo2 -= PI
                                    End If
                                End If
                            ElseIf Math.Abs(ax2 - dx1) < 0.1 Then
                                If ay2 > dy1 Then
                                    Kakudo2 = PI * 0.5
                                ElseIf ay2 < dy1 Then
                                    Kakudo2 = PI * (-0.5)
                                End If
                            ElseIf Math.Abs(ay2 - dy1) < 0.1 Then
                                If ax2 > dx1 Then
                                    Kakudo2 = 0
                                ElseIf ax2 < dx1 Then
                                    Kakudo2 = PI
                                End If
                            Else
                                Kakudo2 = Math.Abs(Math.Atan((ay2 - dy1) / (ax2 - dx1)))
                                If ax2 - dx1 < 0 And ay2 - dy1 >= 0 Then
                                    Kakudo2 = PI - Kakudo2
                                ElseIf ax2 - dx1 >= 0 And ay2 - dy1 < 0 Then
                                    Kakudo2 *= -1
                                ElseIf ax2 - dx1 < 0 And ay2 - dy1 < 0 Then
                                    Kakudo2 -= PI
                                End If
                            End If

                            Kakudo1 = MyCal.RadToDeg(Kakudo1)
                            Kakudo2 = MyCal.RadToDeg(Kakudo2)
                            If Kakudo1 = 0 And Kakudo2 = 0 Then

                            Else
                                s = UBound(sArrayJ)
                                ' As in the 3 m pass, Kakudo1 goes first as the start angle. The
                                ' entry is skipped only when both angles are exactly 0.
                                sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & Radius & " " & Kakudo1 & " " & Kakudo2
                                ReDim Preserve sArrayJ(s + 1)
                                arcCnt += 1
                            End If
                        End If
                    Next

                End If
            End If

            '２階・５階以上　寸法線――――――――――――――――――――――――――――――――――

            If stLineER3 Is Nothing = False Then

                ' A single-entry stLineER3 gets neither labels nor dimensions, just as its lines
                ' were skipped above.
                If UBound(stLineER3) >= 1 Then

                    '火災見立て線5m

                    s = UBound(sArrayJ)
                    ' Returns to line type 1 for the labels and dimensions. This is reached
                    ' only when stLineER3 has two or more entries. Otherwise line type 6
                    ' remains in effect for the stLineER5 labels below.
                    sArrayJ(s) = "lt" & 1
                    ReDim Preserve sArrayJ(s + 1)

                    ' kx0/ky0 record the midpoint, per stLineER3 index, wherever the 3000
                    ' dimension was tried. The stLineER5 pass below reads them by its own
                    ' index and skips its 5000 dimension wherever a midpoint was recorded.
                    ' Both arrays exist only if this block ran, that is, when stLineER3 has
                    ' two or more entries.
                    ReDim kx0(UBound(stLineER3)), ky0(UBound(stLineER3))

                    ' Each stLineER3 segment gets one label. With bRikauDstncWrite it also gets a
                    ' 3000 dimension and a 5000 dimension on the side the probes choose.
                    For i = 0 To UBound(stLineER3)
                        px1 = stLineER3(i).stPoint.ptX
                        py1 = stLineER3(i).stPoint.ptY
                        px2 = stLineER3(i).enPoint.ptX
                        py2 = stLineER3(i).enPoint.ptY

                        ' All-zero entries are skipped before the length test, and their kx0/ky0
                        ' slots stay at 0 from the ReDim.
                        If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                            Continue For
                        End If

                        ' Segments shorter than 4000 get neither the label nor a dimension.
                        If Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2) < 4000 Then
                            ' Continue For here also leaves kx0/ky0 at 0 for this index, so the
                            ' stLineER5 pass can still draw a 5000 dimension at the same index.
                            Continue For
                        End If
                        ' When distances are drawn, the label sits a third of the way along
                        ' the segment, leaving the midpoint to the dimension. Otherwise it
                        ' sits at the midpoint. For example, (0,0)-(9000,0) puts it at x 3000
                        ' instead of 4500.
                        If bRikauDstncWrite = True Then
                            divNum = 3
                        Else
                            divNum = 2
                        End If
                        px0 = px2 - px1
                        py0 = py2 - py1
                        dx1 = px1 + (px2 - px1) / divNum
                        dy1 = py1 + (py2 - py1) / divNum

                        ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                        ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY


                        ' Has 8 characters, so the anchor moves 4 × siTxtTypeW / iScale.
                        sMoji = "1階の延焼ライン"
                        If px0 <= 0 And py0 < 0 Then
                            px0 *= -1
                            py0 *= -1
                            ' With siTxtTypeW 2.5 and iScale 0.01, the shift is half of 8 × 2.5 /
                            ' 0.01, which is 1000 along the segment.
                            dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                        ElseIf px0 > 0 And py0 < 0 Then
                            If Math.Abs(py0 / px0) > 1 Then
                                px0 *= -1
                                py0 *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                        ElseIf px0 < 0 And py0 >= 0 Then
                            If Math.Abs(py0 / px0) < 1 Then
                                px0 *= -1
                                py0 *= -1
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                        Else
                            dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                        End If
                        s = UBound(sArrayJ)
                        ' The label's text direction px0/py0 is the flipped segment vector.
                        sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & px0 & " " & py0 & " " & """" & sMoji
                        ReDim Preserve sArrayJ(s + 1)

                        If bRikauDstncWrite = True Then
                            If Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2) > 2000 Then

                                ' dx1/dy1 is reset to the exact midpoint, because the label step
                                ' above moved it.
                                dx1 = (px1 + px2) / 2
                                dy1 = (py1 + py2) / 2
                                kx0(i) = dx1
                                ky0(i) = dy1
                                ' dx3 is 3000 out on the NormalVectorLC side. A 200-long probe
                                ' from 2900 to 3100 around it is tested against the original
                                ' lines and the road centre lines.
                                dx3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 3000
                                dy3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 3000
                                ax3 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 3100
                                ay3 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 3100
                                ax4 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 2900
                                ay4 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 2900

                                ' A hit means an original line or a road centre line passes within
                                ' 100 of the 3000 point on this side.
                                JudgeHit = 0
                                For j = 0 To UBound(OrgnLine)
                                    bx1 = OrgnLine(j).stPoint.ptX
                                    by1 = OrgnLine(j).stPoint.ptY
                                    bx2 = OrgnLine(j).enPoint.ptX
                                    by2 = OrgnLine(j).enPoint.ptY
                                    ' The probe is passed inner end first, from ax4 to ax3. Only a
                                    ' True result is used.
                                    If MyCal.JdgLineIntSec(ax4, ay4, ax3, ay3, bx1, by1, bx2, by2) = True Then
                                        JudgeHit = 1
                                    End If
                                Next

                                ' Road centre lines take part only when stRoadCntr exists.
                                If stRoadCntr Is Nothing = False Then
                                    For j = 0 To UBound(stRoadCntr)
                                        bx1 = stRoadCntr(j).stPoint.ptX
                                        by1 = stRoadCntr(j).stPoint.ptY
                                        bx2 = stRoadCntr(j).enPoint.ptX
                                        by2 = stRoadCntr(j).enPoint.ptY
                                        If MyCal.JdgLineIntSec(ax4, ay4, ax3, ay3, bx1, by1, bx2, by2) = True Then
                                            JudgeHit = 1
                                        End If
                                    Next
                                End If

                                ' If nothing is hit on that side, the same test runs on the
                                ' NormalVectorRC side, and a hit there sets JudgeHit to 2.
                                ' JudgeHit 1 or 2 records which side dx3 ended on, and 0 means
                                ' no dimension.
                                If JudgeHit = 0 Then
                                    ' dx3/dy3 moves to the NormalVectorRC side whether or not that
                                    ' side then hits. With JudgeHit still 0, nothing below draws
                                    ' from it.
                                    dx3 = dx1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 3000
                                    dy3 = dy1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 3000
                                    ax3 = dx1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 3100
                                    ay3 = dy1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 3100
                                    ax4 = dx1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 2900
                                    ay4 = dy1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 2900

                                    JudgeHit = 0
                                    For j = 0 To UBound(OrgnLine)
                                        bx1 = OrgnLine(j).stPoint.ptX
                                        by1 = OrgnLine(j).stPoint.ptY
                                        bx2 = OrgnLine(j).enPoint.ptX
                                        by2 = OrgnLine(j).enPoint.ptY
                                        If MyCal.JdgLineIntSec(ax4, ay4, ax3, ay3, bx1, by1, bx2, by2) = True Then
                                            JudgeHit = 2
                                        End If
                                    Next

                                    If stRoadCntr Is Nothing = False Then
                                        For j = 0 To UBound(stRoadCntr)
                                            bx1 = stRoadCntr(j).stPoint.ptX
                                            by1 = stRoadCntr(j).stPoint.ptY
                                            bx2 = stRoadCntr(j).enPoint.ptX
                                            by2 = stRoadCntr(j).enPoint.ptY
                                            If MyCal.JdgLineIntSec(ax4, ay4, ax3, ay3, bx1, by1, bx2, by2) = True Then
                                                JudgeHit = 2
                                            End If
                                        Next
                                    End If
                                End If

                                ' The 3000 dimension runs from the midpoint out to dx3.
                                If JudgeHit >= 1 Then
                                    s = UBound(sArrayJ)
                                    ' This entry runs from the midpoint on the segment out to
                                    ' dx3/dy3 on the side that hit.
                                    sArrayJ(s) = dx1 & " " & dy1 & " " & dx3 & " " & dy3
                                    ReDim Preserve sArrayJ(s + 1)
                                    ' End bars 2000 long run along the segment at dx3 and at the
                                    ' midpoint, as in the plan-view dimensions.
                                    pax = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    pay = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px3 = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py3 = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    px4 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    py4 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px5 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py5 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                                    ReDim Preserve sArrayJ(s + 1)
                                    ' "3000" has 4 characters, so the shift is siTxtTypeW /
                                    ' iScale.
                                    sMoji = "3000"
                                    ' The text vector runs from the midpoint to dx3, 3000 long,
                                    ' and px7 starts at its middle, 1500 out.
                                    px0 = dx3 - dx1
                                    py0 = dy3 - dy1
                                    px7 = (dx1 + dx3) / 2
                                    py7 = (dy1 + dy3) / 2
                                    ' ax1/ay1 now holds the unit direction of the dimension line
                                    ' instead of the segment direction used for the label.
                                    ax1 = MyCal.AxisToUnitC(dx1, dy1, dx3, dy3).amtX
                                    ay1 = MyCal.AxisToUnitC(dx1, dy1, dx3, dy3).amtY
                                    If px0 <= 0 And py0 < 0 Then
                                        px0 *= -1
                                        py0 *= -1
                                        px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    ElseIf px0 > 0 And py0 < 0 Then
                                        If Math.Abs(py0 / px0) > 1 Then
                                            px0 *= -1
                                            py0 *= -1
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    ElseIf px0 < 0 And py0 >= 0 Then
                                        If Math.Abs(py0 / px0) < 1 Then
                                            px0 *= -1
                                            py0 *= -1
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    Else
                                        px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    End If
                                    s = UBound(sArrayJ)
                                    ReDim Preserve sArrayJ(s + 1)
                                    sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px0 & " " & py0 & " " & """" & sMoji
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = "ci " & dx3 & " " & dy3 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)
                                End If

                                ' The 5000 dimension starts twice the scaled text height along
                                ' the segment from dx3, so its end circle does not sit on the
                                ' circle of the 3000 dimension.
                                dx3 = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * siTxtTypeH / iScale * 2
                                dy3 = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * siTxtTypeH / iScale * 2

                                ' The 5000 dimension runs back toward the segment and across
                                ' it. Going 3000 out on one side and then 5000 back ends 2000
                                ' past the segment on the other side. With JudgeHit 0, dx4/dy4
                                ' are not set and nothing below is drawn.
                                If JudgeHit = 1 Then
                                    ' With JudgeHit 1, dx3 lies on the NormalVectorLC side and
                                    ' this dimension heads along NormalVectorRC. With JudgeHit 2
                                    ' the two sides swap.
                                    dx4 = dx3 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5000
                                    dy4 = dy3 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5000
                                ElseIf JudgeHit = 2 Then
                                    dx4 = dx3 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5000
                                    dy4 = dy3 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5000
                                End If

                                If JudgeHit >= 1 Then
                                    s = UBound(sArrayJ)
                                    ' Written from dx4 to dx3. The text vector is dx3 - dx4,
                                    ' taken before the flip rule.
                                    sArrayJ(s) = dx4 & " " & dy4 & " " & dx3 & " " & dy3
                                    ReDim Preserve sArrayJ(s + 1)
                                    pax = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    pay = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px3 = dx3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py3 = dy3 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    ' The bars sit at dx3 and dx4. dx3 was shifted along the
                                    ' segment, so this bar is separate from the bar of the 3000
                                    ' dimension.
                                    px4 = dx4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    py4 = dy4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px5 = dx4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py5 = dy4 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                                    ReDim Preserve sArrayJ(s + 1)
                                    sMoji = "5000"
                                    px0 = dx3 - dx4
                                    py0 = dy3 - dy4
                                    px7 = (dx4 + dx3) / 2
                                    py7 = (dy4 + dy3) / 2
                                    ' ax1/ay1 also points from dx4 to dx3, so the anchor shift
                                    ' follows px0/py0 as it was before the flip rule.
                                    ax1 = MyCal.AxisToUnitC(dx4, dy4, dx3, dy3).amtX
                                    ay1 = MyCal.AxisToUnitC(dx4, dy4, dx3, dy3).amtY
                                    If px0 <= 0 And py0 < 0 Then
                                        px0 *= -1
                                        py0 *= -1
                                        px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    ElseIf px0 > 0 And py0 < 0 Then
                                        If Math.Abs(py0 / px0) > 1 Then
                                            px0 *= -1
                                            py0 *= -1
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    ElseIf px0 < 0 And py0 >= 0 Then
                                        If Math.Abs(py0 / px0) < 1 Then
                                            px0 *= -1
                                            py0 *= -1
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    Else
                                        px7 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        py7 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    End If
                                    s = UBound(sArrayJ)
                                    ReDim Preserve sArrayJ(s + 1)
                                    sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px0 & " " & py0 & " " & """" & sMoji
                                    s = UBound(sArrayJ)
                                    ' Circles mark both ends of the 5000 dimension, at dx4 and at
                                    ' the shifted dx3.
                                    sArrayJ(s) = "ci " & dx4 & " " & dy4 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = "ci " & dx3 & " " & dy3 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)
                                End If
                            End If
                        End If
                    Next

                End If

            End If

            If stLineER5 Is Nothing = False Then
                If UBound(stLineER5) >= 1 Then

                    '火災見立て線10m

                    For i = 0 To UBound(stLineER5)
                        ' Each stLineER5 segment gets a label when it is non-empty and at least
                        ' 4000 long. It gets a 5000 dimension when the test below allows.
                        px1 = stLineER5(i).stPoint.ptX
                        py1 = stLineER5(i).stPoint.ptY
                        px2 = stLineER5(i).enPoint.ptX
                        py2 = stLineER5(i).enPoint.ptY

                        ' An all-zero entry or one shorter than 4000 gets no label, but the
                        ' dimension check below still runs for it.
                        If px1 = 0 And py1 = 0 And px2 = 0 And py2 = 0 Then
                        ElseIf Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2) < 4000 Then
                        Else
                            If bRikauDstncWrite = True Then
                                divNum = 3
                            Else
                                divNum = 2
                            End If
                            px0 = px2 - px1
                            py0 = py2 - py1
                            dx1 = px1 + (px2 - px1) / divNum
                            dy1 = py1 + (py2 - py1) / divNum

                            ax1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtX
                            ay1 = MyCal.AxisToUnitC(px1, py1, px2, py2).amtY


                            ' Has 10 characters, so the anchor moves 5 × siTxtTypeW / iScale.
                            sMoji = "2階以上の延焼ライン"
                            If px0 <= 0 And py0 < 0 Then
                                px0 *= -1
                                py0 *= -1
                                ' With siTxtTypeW 2.5 and iScale 0.01, the shift is half of 10 ×
                                ' 2.5 / 0.01, which is 1250.
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                            ElseIf px0 > 0 And py0 < 0 Then
                                If Math.Abs(py0 / px0) > 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            ElseIf px0 < 0 And py0 >= 0 Then
                                If Math.Abs(py0 / px0) < 1 Then
                                    px0 *= -1
                                    py0 *= -1
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2
                                Else
                                    dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                    dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                End If
                            Else
                                dx1 += ax1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                                dy1 += ay1 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 * -1
                            End If
                            s = UBound(sArrayJ)
                            sArrayJ(s) = "ch " & dx1 & " " & dy1 & " " & px0 & " " & py0 & " " & """" & sMoji
                            ReDim Preserve sArrayJ(s + 1)
                        End If

                        ' Draws a dimension only where the stLineER3 pass recorded no midpoint
                        ' at this index (both values 0, or no slot at all when that pass did
                        ' not run or stLineER3 is shorter). kx0/ky0 are read with the stLineER5
                        ' index. This check sits outside the label condition above, so a
                        ' segment between 2000 and 4000 long can get a dimension without a
                        ' label.
                        If bRikauDstncWrite = True AndAlso (kx0 Is Nothing OrElse i > UBound(kx0) OrElse (kx0(i) = 0 And ky0(i) = 0)) Then

                            If Math.Sqrt((px2 - px1) ^ 2 + (py2 - py1) ^ 2) > 2000 Then

                                ' The midpoint is recomputed here because the label step may have
                                ' moved dx1/dy1, or may have skipped setting it.
                                dx1 = (px1 + px2) / 2
                                dy1 = (py1 + py2) / 2
                                If Math.Abs(px1 - px2) < 1 And Math.Abs(py1 - py2) < 1 Then

                                Else

                                    ' This probe runs from the midpoint itself out to 5100 on
                                    ' the NormalVectorLC side, so any original line within
                                    ' 5100 on that side counts as a hit. If nothing is hit,
                                    ' the 5000 dimension flips to the NormalVectorRC side. It
                                    ' is drawn on one side or the other in every case.
                                    dx2 = dx1 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(px1, py1, px2, py2))).amtX * 5000
                                    dy2 = dy1 + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(px1, py1, px2, py2))).amtY * 5000
                                    ax2 = dx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5100
                                    ay2 = dy1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5100

                                    ' Only OrgnLine is tested here. Road centre lines are not,
                                    ' unlike in the stLineER3 probes.
                                    JudgeHit = 0
                                    For j = 0 To UBound(OrgnLine)
                                        bx1 = OrgnLine(j).stPoint.ptX
                                        by1 = OrgnLine(j).stPoint.ptY
                                        bx2 = OrgnLine(j).enPoint.ptX
                                        by2 = OrgnLine(j).enPoint.ptY
                                        ' Any crossing keeps dx2/dy2 on the NormalVectorLC side.
                                        If MyCal.JdgLineIntSec(dx1, dy1, ax2, ay2, bx1, by1, bx2, by2) = True Then
                                            JudgeHit = 1
                                        End If
                                    Next
                                    If JudgeHit <> 1 Then
                                        ' Without a hit, the far end is recomputed on the
                                        ' NormalVectorRC side, 5000 from the midpoint.
                                        dx2 = dx1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtX * 5000
                                        dy2 = dy1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(px1, py1, px2, py2)).amtY * 5000
                                    End If

                                    s = UBound(sArrayJ)
                                    ' The dimension line runs from the midpoint to dx2/dy2, on
                                    ' whichever side was chosen.
                                    sArrayJ(s) = dx1 & " " & dy1 & " " & dx2 & " " & dy2
                                    ReDim Preserve sArrayJ(s + 1)

                                    ' End bars 2000 long run along the segment at both ends, as in
                                    ' the other dimensions.
                                    pax = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    pay = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px3 = dx2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py3 = dy2 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    px4 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000
                                    py4 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000
                                    px5 = dx1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtX * 1000 * -1
                                    py5 = dy1 + MyCal.AxisToUnitC(px1, py1, px2, py2).amtY * 1000 * -1
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = pax & " " & pay & " " & px3 & " " & py3
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = px4 & " " & py4 & " " & px5 & " " & py5
                                    ReDim Preserve sArrayJ(s + 1)
                                    sMoji = "5000"
                                    ' px6/py6 is the 5000-long dimension vector used as the text
                                    ' direction. px7 starts 2500 out.
                                    px6 = dx2 - dx1
                                    py6 = dy2 - dy1
                                    px7 = (dx1 + dx2) / 2
                                    py7 = (dy1 + dy2) / 2
                                    ' ax10/ay10 is the unit direction of the dimension, used for
                                    ' the quarter-width shift. That shift is 250 with siTxtTypeW
                                    ' 2.5 and iScale 0.01.
                                    ax10 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtX
                                    ay10 = MyCal.AxisToUnitC(dx1, dy1, dx2, dy2).amtY
                                    If px6 <= 0 And py6 < 0 Then
                                        px6 *= -1
                                        py6 *= -1
                                        px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                    ElseIf px6 > 0 And py6 < 0 Then
                                        If Math.Abs(py6 / px6) > 1 Then
                                            px6 *= -1
                                            py6 *= -1
                                            px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    ElseIf px6 < 0 And py6 >= 0 Then
                                        If Math.Abs(py6 / px6) < 1 Then
                                            px6 *= -1
                                            py6 *= -1
                                            px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                            py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2
                                        Else
                                            px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                            py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        End If
                                    Else
                                        px7 += ax10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                        py7 += ay10 * (Len(sMoji.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1
                                    End If
                                    s = UBound(sArrayJ)
                                    ReDim Preserve sArrayJ(s + 1)
                                    sArrayJ(s) = "ch " & px7 & " " & py7 & " " & px6 & " " & py6 & " " & """" & sMoji
                                    s = UBound(sArrayJ)
                                    ' Circles mark the midpoint and the far end of the 5000
                                    ' dimension, with the text-height radius.
                                    sArrayJ(s) = "ci " & dx1 & " " & dy1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)
                                    s = UBound(sArrayJ)
                                    sArrayJ(s) = "ci " & dx2 & " " & dy2 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(s + 1)

                                End If
                            End If

                        End If

                    Next

                End If
            End If

        End If

        '完了処理
        s = UBound(sArrayJ)
        ' The header is repeated, so the block ends with the same layer group, layer, colour
        ' and line type 1 it started with.
        sArrayJ(s) = "lg" & sCngLayerG
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        sArrayJ(s) = "ly" & sCngLayerY
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        sArrayJ(s) = "lc" & iCngLnType
        ReDim Preserve sArrayJ(s + 1)

        s = UBound(sArrayJ)
        ' After this entry the spare slot is the last one, and it takes the "#" below.
        sArrayJ(s) = "lt" & 1
        ReDim Preserve sArrayJ(s + 1)


        ' The spare empty slot takes the closing "#" without growing the array. The file then
        ' ends with "#" and has no trailing empty entry. This is the marker that the cut near
        ' the top of this method looks for.
        s = UBound(sArrayJ)
        ' This is the only write that is not followed by a ReDim. The array written to the file
        ' below therefore ends with this entry.
        sArrayJ(s) = "#"

        ' Overwrites the whole file. On .NET Framework, Encoding.Default is the system ANSI
        ' code page, which is code page 932 on Japanese-language Windows. Under a code page
        ' without Japanese characters, the Japanese labels cannot be encoded.
        IO.File.WriteAllLines(Hairetsu.sFilePathJ, sArrayJ, System.Text.Encoding.Default)

    End Sub


End Class
