' Rebuilds the shared list sArrayJ and writes it to sFilePathJ: it drops the first entry, rewrites
' the cn entry, cuts the list at the first # entry, then appends records for the features the
' flags select. Records are space-separated lines: four numbers for a segment, ch for a label, ci
' for a circle or arc, sl and sc for filled shapes, and lg, ly, lc, lt for settings. Every append
' writes the empty tail slot at UBound(sArrayJ) and then grows the array by one, so the closing #
' lands in that slot. Geometry comes from shared fields of the class.
Imports ClassLibraryThings
Imports System.IO
Imports System.Text

Partial Public Class TextWork

    ''' <summary>
    ''' Needs sArrayJ to hold at least two entries on entry, because the first is dropped and an
    ''' entry is then written at index zp; iLyrNm must have an entry at the resolved layer-group
    ''' index. Reads many shared flags and arrays of TextWork and writes the file named by
    ''' sFilePathJ, replacing any file already there. Both MessageBox calls only inform: after the
    ''' scale warning the method goes on, and after the no-region warning only the repeat loop ends
    ''' while all later sections are still written.
    ''' </summary>
    Public Sub TextOut2()

        ' i is reused throughout as the current upper bound of sArrayJ, which is also the index of
        ' its empty tail slot; j and k are loop indexes, and zp serves in turn as the index of the
        ' cn entry, the OrgnLine loop index and a count of neighbourhood corner arcs.
        Dim i As Integer, j As Integer, k As Integer
        Dim LoopCnt As Integer
        ' tmpDbl holds the summed SqareSum area inside the repeat loop and later the sweep angle,
        ' in radians, of a filled corner arc.
        Dim tmpDbl As Double
        Dim zp As Integer

        ' sThis_* hold the current source segment; sPnt_* are reused, first as a label's direction
        ' vector (x0, y0) and anchor (x1, y1), then in the dimension code as the dimension line's
        ' start and end points.
        Dim sThis_x0 As Double, sThis_y0 As Double, sThis_x1 As Double, sThis_y1 As Double
        Dim sPnt_x0 As Double, sPnt_y0 As Double, sPnt_x1 As Double, sPnt_y1 As Double, sPnt1 As Double
        Dim strDstcName As String
        Dim SiteXB As Double, SiteYB As Double
        ' π, computed as 4·atan(1); the angle code below uses it for quarter, half and full turns.
        Dim PI As Double = Math.Atan(1) * 4
        ' Rad1 and Rad2 are the angles of the two corner points seen from the arc centre, first in
        ' radians and later converted to degrees in the same variables.
        Dim Rad1 As Double, Rad2 As Double
        Dim dmySngl As Double, dX As Double, dY As Double
        Dim dX1 As Double, dY1 As Double

        Dim sThis_xT As Double, sThis_yT As Double
        Dim LayerGr As Integer

        Dim my_x0 As Double, my_x1 As Double, my_y0 As Double, my_y1 As Double
        Dim x_Average As Double, y_Average As Double
        ' LoopOFF set to 1 ends the repeat loop; LoopCnt first holds the index of the # entry and
        ' is later reset to count repeat passes.
        Dim LoopOFF As Double
        Dim fixWH As Double
        ' dPnt0/dY11 and dPnt1/dPnt2 are the two ends of a probe segment laid along a normal
        ' through a candidate dimension end; their names do not follow the x/y pairing.
        Dim dPnt0 As Double
        Dim dPnt1 As Double
        Dim dPnt2 As Double
        ' t_* and u_* are the ends of the tick lines drawn at the far end and at the midpoint of a
        ' dimension line.
        Dim t_x0 As Double
        Dim t_y0 As Double
        Dim t_x1 As Double
        Dim t_y1 As Double
        Dim u_x0 As Double
        Dim u_y0 As Double
        Dim u_x1 As Double
        Dim u_y1 As Double
        Dim dArea As Double = 0
        ' MaxR is the corner-arc radius in the neighbourhood section, taken from KinrinDst as an
        ' Integer.
        Dim MaxR As Integer
        Dim my_xT As Double
        Dim my_yT As Double
        Dim dY11 As Double
        ' subLtf records which normal side matched an OrgnLine segment: 0 none, 1 the
        ' NormalVectorLC side, 2 the NormalVectorRC side; only a nonzero value draws a dimension.
        Dim subLtf As Integer

        ' Drops the first entry by shifting every later entry down one place and then shrinking
        ' the array by one; entries a, b, c become b, c.
        i = UBound(sArrayJ)
        For j = 0 To i - 1
            sArrayJ(j) = sArrayJ(j + 1)
        Next
        ReDim Preserve sArrayJ(i - 1)
        i = UBound(sArrayJ)
        zp = 0
        ' zp ends as the last entry starting with cn, because the loop keeps overwriting it
        ' without exiting; if no entry matches, zp stays 0 and the first entry is overwritten by
        ' the new cn record.
        For j = 0 To i
            If Left$(sArrayJ(j), 2) = "cn" Then zp = j
        Next
        sArrayJ(zp) = "cn" & iCngTxtType

        ' Finds the first entry starting with # and truncates the array so that entry becomes the
        ' tail slot, which the next append then overwrites. With no such entry LoopCnt stays 0,
        ' only the first entry survives the truncation, and that entry is overwritten by the lg
        ' record.
        LoopCnt = 0
        i = UBound(sArrayJ)
        For j = 0 To i
            If Left$(sArrayJ(j), 1) = "#" Then
                LoopCnt = j
                Exit For
            End If
        Next
        ReDim Preserve sArrayJ(LoopCnt)
        ' Maps a one-character layer-group code to an index: a to f in either case give 10 to 15,
        ' like a hexadecimal digit, and anything else goes through Val, so "7" gives 7 and text
        ' that does not start with a number gives 0.
        If sCngLayerG = "a" Or sCngLayerG = "A" Then
            LayerGr = 10
        ElseIf sCngLayerG = "b" Or sCngLayerG = "B" Then
            LayerGr = 11
        ElseIf sCngLayerG = "c" Or sCngLayerG = "C" Then
            LayerGr = 12
        ElseIf sCngLayerG = "d" Or sCngLayerG = "D" Then
            LayerGr = 13
        ElseIf sCngLayerG = "e" Or sCngLayerG = "E" Then
            LayerGr = 14
        ElseIf sCngLayerG = "f" Or sCngLayerG = "F" Then
            LayerGr = 15
        Else
            LayerGr = Val(sCngLayerG)
        End If

        ' iCngScale is the reciprocal of the iLyrNm entry for that group; an entry of 100 gives
        ' 0.01, which is then compared exactly with iScale.
        iCngScale = 1 / iLyrNm(LayerGr)

        ' When HouikakuFlg is 0 and the two scales differ, a warning says the layer group's scale
        ' differs so the drawing cannot come out right; nothing is stopped and the file is still
        ' written with these records.
        If HouikakuFlg = 0 And iCngScale <> iScale Then
            MessageBox.Show("レイヤグループの縮尺が異なるため正しく描画できません。", "エラー",
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

        End If

        ' Appends the setting records in the order lg, ly, lc, lt; each write fills the empty tail
        ' slot and the following ReDim Preserve adds a new empty tail, the pattern every append
        ' below follows.
        i = UBound(sArrayJ)
        sArrayJ(i) = "lg" & sCngLayerG
        ReDim Preserve sArrayJ(i + 1)

        i = UBound(sArrayJ)
        sArrayJ(i) = "ly" & sCngLayerY
        ReDim Preserve sArrayJ(i + 1)

        i = UBound(sArrayJ)
        sArrayJ(i) = "lc" & iCngLnType
        ReDim Preserve sArrayJ(i + 1)

        i = UBound(sArrayJ)
        sArrayJ(i) = "lt" & iCngLtType
        ReDim Preserve sArrayJ(i + 1)

        '壁面後退作図
        If SetbackFlg = 1 Then
            ' Setback output runs only when SetbackFlg is 1, and the neighbourhood section is its
            ' ElseIf, so at most one of the two is drawn. With bSetBckRpt False a single setback
            ' is drawn from lnLstSum as it stands; with True the repeat loop further down
            ' recomputes it for growing distances.
            If bSetBckRpt = False Then
                ' lnLstSum is a two-dimensional table; any cell whose start x is exactly 0 counts
                ' as empty and is skipped entirely.
                For j = 0 To lnLstSum.GetLength(0) - 1
                    For k = 0 To lnLstSum.GetLength(1) - 1
                        If lnLstSum(j, k).stPoint.ptX <> 0 Then
                            sThis_x0 = lnLstSum(j, k).stPoint.ptX
                            sThis_y0 = lnLstSum(j, k).stPoint.ptY
                            sThis_x1 = lnLstSum(j, k).enPoint.ptX
                            sThis_y1 = lnLstSum(j, k).enPoint.ptY
                            ' Here the array is grown first and the old tail slot written
                            ' afterwards, which has the same effect as writing first and growing
                            ' after.
                            i = UBound(sArrayJ)
                            ReDim Preserve sArrayJ(i + 1)
                            sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                            ' Runs for bRikauLineWrite, or for SetBckMode 2 even when
                            ' bRikauLineWrite is False. The label is enclosed between an lt record
                            ' with type 1 and one that restores iCngLtType.
                            If bRikauLineWrite Or SetBckMode = 2 Then
                                i = UBound(sArrayJ)
                                sArrayJ(i) = "lt" & 1
                                ReDim Preserve sArrayJ(i + 1)
                                ' Segments with all four coordinates zero, and segments shorter
                                ' than 2000 units, get no label; a length of exactly 2000 does get
                                ' one.
                                If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                                    If Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2) >= 2000 Then
                                        ' sPnt_x0/y0 start as the segment's direction vector and
                                        ' sPnt_x1/y1 as its midpoint; for (0,0)-(4000,0) they are
                                        ' (4000,0) and (2000,0).
                                        sPnt_x0 = sThis_x1 - sThis_x0
                                        sPnt_y0 = sThis_y1 - sThis_y0
                                        sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                                        sPnt_y1 = (sThis_y0 + sThis_y1) / 2
                                        SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                                        SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY
                                        ' Mode 1 uses the fixed label 壁面後退線 (wall setback line);
                                        ' mode 2 shows SetBckRate as a percentage with up to two
                                        ' decimals, so a rate of 0.125 reads 12.5% 後退線.
                                        If SetBckMode = 1 Then
                                            strDstcName = "壁面後退線"
                                        ElseIf SetBckMode = 2 Then
                                            strDstcName = Format(SetBckRate * 100, "0.##") & "% 後退線"
                                        End If
                                        ' Picks the reading direction: the vector is reversed when
                                        ' the segment's angle lies in (-180°, -45°) or (135°,
                                        ' 180°], so for any nonzero vector the drawn angle ends in
                                        ' [-45°, 135°]. In every case the anchor moves half the
                                        ' label length, Len × siTxtTypeW / iScale / 2, along the
                                        ' AxisToUnitC components, forward when reversed and
                                        ' backward otherwise. Example: (0,0)-(-3000,-1000) has
                                        ' vector (-3000,-1000), takes the first branch and is
                                        ' drawn with direction (3000,1000). The divisions by
                                        ' sPnt_x0 only occur where it is nonzero.
                                        If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                                            sPnt_x0 = sPnt_x0 * -1
                                            sPnt_y0 = sPnt_y0 * -1
                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                        ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                                            If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                                                sPnt_x0 = sPnt_x0 * -1
                                                sPnt_y0 = sPnt_y0 * -1
                                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                            Else
                                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                            End If
                                        ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                                            If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                                                sPnt_x0 = sPnt_x0 * -1
                                                sPnt_y0 = sPnt_y0 * -1
                                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                            Else
                                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                            End If
                                        Else
                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                        End If

                                        ' A ch record holds anchor x y, direction x y, then a
                                        ' double quote from Chr(34) followed by the label text; no
                                        ' closing quote is written.
                                        i = UBound(sArrayJ)
                                        sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " _
                                            & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                                        ReDim Preserve sArrayJ(i + 1)
                                    End If
                                End If
                                ' Restores the chosen line type after the type 1 used around the
                                ' label.
                                i = UBound(sArrayJ)
                                sArrayJ(i) = "lt" & iCngLtType
                                ReDim Preserve sArrayJ(i + 1)
                            End If
                            ' Draws a dimension for the setback distance out from the segment
                            ' midpoint. The test is strictly > 2000, unlike the >= 2000 used for
                            ' the label, so a segment of exactly 2000 gets a label but no
                            ' dimension.
                            If bRikauDstncWrite = True Then
                                i = UBound(sArrayJ)
                                sArrayJ(i) = "lt" & 1
                                ReDim Preserve sArrayJ(i + 1)
                                If Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2) > 2000 Then
                                    '接続先のwith条件分
                                    sPnt_x0 = (sThis_x0 + sThis_x1) / 2
                                    sPnt_y0 = (sThis_y0 + sThis_y1) / 2
                                    ' Tries the NormalVectorLC side first: the candidate end lies
                                    ' SetBckDst along that normal from the midpoint, and a probe
                                    ' from 100 behind to 100 beyond it is checked against every
                                    ' OrgnLine segment with JdgLineIntSec.
                                    sPnt_x1 = sPnt_x0 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * SetBckDst
                                    sPnt_y1 = sPnt_y0 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * SetBckDst

                                    dPnt1 = sPnt_x1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * 100
                                    dPnt2 = sPnt_y1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * 100
                                    dPnt0 = sPnt_x1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * -100
                                    dY11 = sPnt_y1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * -100
                                    ' subLtf stays 1 once any OrgnLine segment matches; the loop
                                    ' always runs over all of OrgnLine and does not stop at the
                                    ' first hit.
                                    subLtf = 0
                                    For zp = 0 To UBound(OrgnLine)
                                        my_x0 = OrgnLine(zp).stPoint.ptX
                                        my_y0 = OrgnLine(zp).stPoint.ptY
                                        my_x1 = OrgnLine(zp).enPoint.ptX
                                        my_y1 = OrgnLine(zp).enPoint.ptY

                                        If MyCal.JdgLineIntSec(dPnt0, dY11, dPnt1, dPnt2, my_x0, my_y0, my_x1, my_y1) = True Then
                                            subLtf = 1
                                        End If
                                    Next
                                    ' Only when the LC side finds nothing is the NormalVectorRC
                                    ' side tried with the same probe, so if both sides would match
                                    ' the LC side wins. When neither matches, no dimension is
                                    ' drawn and sPnt_x1/y1 are left at the RC candidate.
                                    If subLtf = 0 Then
                                        sPnt_x1 = sPnt_x0 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * SetBckDst
                                        sPnt_y1 = sPnt_y0 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * SetBckDst

                                        dPnt1 = sPnt_x1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * 100
                                        dPnt2 = sPnt_y1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * 100
                                        dPnt0 = sPnt_x1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * -100
                                        dY11 = sPnt_y1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * -100
                                        subLtf = 0
                                        For zp = 0 To UBound(OrgnLine)
                                            my_x0 = OrgnLine(zp).stPoint.ptX
                                            my_y0 = OrgnLine(zp).stPoint.ptY
                                            my_x1 = OrgnLine(zp).enPoint.ptX
                                            my_y1 = OrgnLine(zp).enPoint.ptY

                                            If MyCal.JdgLineIntSec(dPnt0, dY11, dPnt1, dPnt2, my_x0, my_y0, my_x1, my_y1) = True Then
                                                subLtf = 2
                                            End If
                                        Next
                                    End If
                                    ' Dimension output: the line from the midpoint to the chosen
                                    ' end, a 2000-unit tick through each of its two ends running
                                    ' 1000 each way along the source segment's AxisToUnitC
                                    ' components, the distance text and a small circle at each
                                    ' end.
                                    If subLtf >= 1 Then
                                        i = UBound(sArrayJ)
                                        sArrayJ(i) = sPnt_x0 & " " & sPnt_y0 & " " & sPnt_x1 & " " & sPnt_y1 '道路寸法
                                        ReDim Preserve sArrayJ(i + 1)
                                        ' t_* is the tick through the chosen end and u_* the tick
                                        ' through the midpoint; with components (1,0) and an end
                                        ' at (2000,1500), the end tick runs from (3000,1500) to
                                        ' (1000,1500).
                                        t_x0 = sPnt_x1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000
                                        t_y0 = sPnt_y1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000
                                        t_x1 = sPnt_x1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000 * -1
                                        t_y1 = sPnt_y1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000 * -1
                                        u_x0 = sPnt_x0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000
                                        u_y0 = sPnt_y0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000
                                        u_x1 = sPnt_x0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000 * -1
                                        u_y1 = sPnt_y0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000 * -1
                                        i = UBound(sArrayJ)
                                        sArrayJ(i) = t_x0 & " " & t_y0 & " " & t_x1 & " " & t_y1
                                        ReDim Preserve sArrayJ(i + 1)
                                        i = UBound(sArrayJ)
                                        sArrayJ(i) = u_x0 & " " & u_y0 & " " & u_x1 & " " & u_y1
                                        ReDim Preserve sArrayJ(i + 1)
                                        ' The text is SetBckDst through plain ToString, so 1500
                                        ' prints as 1500 with no unit; its direction follows the
                                        ' dimension line, not the source segment.
                                        strDstcName = SetBckDst.ToString
                                        dX = sPnt_x1 - sPnt_x0
                                        dY = sPnt_y1 - sPnt_y0
                                        dX1 = (sPnt_x0 + sPnt_x1) / 2
                                        dY1 = (sPnt_y0 + sPnt_y1) / 2
                                        SiteXB = MyCal.AxisToUnitC(sPnt_x0, sPnt_y0, sPnt_x1, sPnt_y1).amtX
                                        SiteYB = MyCal.AxisToUnitC(sPnt_x0, sPnt_y0, sPnt_x1, sPnt_y1).amtY
                                        ' Same reversal rule as the labels, but the extra division
                                        ' by 2 moves the anchor only a quarter of the text length.
                                        ' Example: a 4-character text with siTxtTypeW 2.5 and
                                        ' iScale 0.01 gives 4 × 2.5 / 0.01 = 1000, so the anchor
                                        ' moves 250.
                                        If dX <= 0 And dY < 0 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                        ElseIf dX > 0 And dY < 0 Then
                                            If Math.Abs(dY / dX) > 1 Then
                                                dX = dX * -1
                                                dY = dY * -1
                                                dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                                dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                            Else
                                                dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                                dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                            End If
                                        ElseIf dX < 0 And dY >= 0 Then
                                            If Math.Abs(dY / dX) < 1 Then
                                                dX = dX * -1
                                                dY = dY * -1
                                                dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                                dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                            Else
                                                dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                                dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                            End If
                                        Else
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                        End If

                                        ' Grows first and writes the old tail slot afterwards,
                                        ' which leaves the same empty tail as the other appends.
                                        i = UBound(sArrayJ)
                                        ReDim Preserve sArrayJ(i + 1)
                                        sArrayJ(i) = "ch " & dX1 & " " & dY1 & " " _
                                        & dX & " " & dY & " " & Chr(34) & strDstcName

                                        i = UBound(sArrayJ)
                                        ' Marks both dimension ends with full circles (start 0,
                                        ' end 360) whose radius is siTxtTypeH / 10 / iScale × 2;
                                        ' siTxtTypeH 2.5 and iScale 0.01 give 50.
                                        sArrayJ(i) = "ci " & sPnt_x0 & " " & sPnt_y0 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                        ReDim Preserve sArrayJ(i + 1)

                                        i = UBound(sArrayJ)
                                        sArrayJ(i) = "ci " & sPnt_x1 & " " & sPnt_y1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                        ReDim Preserve sArrayJ(i + 1)

                                    End If

                                End If

                                ' Restores iCngLtType after the type 1 set at the start of this
                                ' block, whether or not a dimension was drawn.
                                i = UBound(sArrayJ)
                                sArrayJ(i) = "lt" & iCngLtType
                                ReDim Preserve sArrayJ(i + 1)
                            End If
                        End If
                    Next
                Next

            Else
                ' Repeat mode: LoopCnt is reset here to count passes, and SetBckDst restarts from
                ' 0 so the first pass uses exactly StbckRptDst.
                LoopOFF = 0
                LoopCnt = 0

                SetBckDst = 0
                ' SetBckArray keeps each pass's total area so the next pass can compare with it;
                ' it has 1001 slots, while the loop writes indexes 0 to 999 at most.
                Dim SetBckArray(1000) As Double
                ' Repeated setback. The distance grows by StbckRptDst on each pass until one of
                ' these occurs: OffSqr is 0, the summed area exceeds AreaSum, the area grows
                ' compared with the previous pass, or 1000 passes run. The pass that stops the
                ' loop draws nothing. With StbckRptDst of 0 the area never changes, so the
                ' area-growth check never ends the loop.
                Do While LoopOFF = 0 And LoopCnt < 1000
                    SetBckDst = SetBckDst + StbckRptDst
                    ' SetBckDst is raised before ModelWork2.OffsetMake is called, and SqareSum,
                    ' OffSqr and lnLstSum are read only after the call returns, so this order must
                    ' stay.
                    ModelWork2.OffsetMake()
                    tmpDbl = 0
                    For i = 0 To UBound(SqareSum)
                        tmpDbl = tmpDbl + SqareSum(i)
                    Next

                    SetBckArray(LoopCnt) = tmpDbl
                    ' The message tells the user that no valid region could be calculated; the
                    ' sections after the setback branch are still written after the loop ends.
                    If OffSqr = 0 Then
                        MessageBox.Show("有効な領域を算出できません。", "エラー",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        LoopOFF = 1
                    Else
                        ' Both stop tests are strict: a total equal to AreaSum, or equal to the
                        ' previous pass's total, lets the loop go on.
                        If AreaSum < tmpDbl Then
                            LoopOFF = 1

                        ElseIf LoopCnt > 0 AndAlso SetBckArray(LoopCnt - 1) < tmpDbl Then
                            LoopOFF = 1
                        Else
                            ' A pass that passes all checks adds every non-empty lnLstSum segment;
                            ' no lt records are written in this branch, so the lines use the
                            ' iCngLtType set above.
                            For j = 0 To lnLstSum.GetLength(0) - 1
                                For k = 0 To lnLstSum.GetLength(1) - 1
                                    If lnLstSum(j, k).stPoint.ptX <> 0 Then
                                        sThis_x0 = lnLstSum(j, k).stPoint.ptX
                                        sThis_y0 = lnLstSum(j, k).stPoint.ptY
                                        sThis_x1 = lnLstSum(j, k).enPoint.ptX
                                        sThis_y1 = lnLstSum(j, k).enPoint.ptY
                                        i = UBound(sArrayJ)
                                        ReDim Preserve sArrayJ(i + 1)
                                        sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                                        ' Only bRikauLineWrite decides the label here; SetBckMode
                                        ' is not consulted in repeat mode.
                                        If bRikauLineWrite = True Then

                                            '後退線の始終点とセットバックラインの始終点の距離が2000㎜以上の時
                                            If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                                                If Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2) >= 2000 Then
                                                    sPnt_x0 = sThis_x1 - sThis_x0
                                                    sPnt_y0 = sThis_y1 - sThis_y0
                                                    sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                                                    sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                                                    SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                                                    SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                                                    ' The label is the pass's distance in metres with up
                                                    ' to three decimals: SetBckDst 1500 gives 1.5m, 2000
                                                    ' gives 2m and 250 gives 0.25m.
                                                    strDstcName = Format(SetBckDst / 1000, "0.###") & "m"

                                                    ' Same reversal and half-length centring as the
                                                    ' single-setback label, with the width taken from
                                                    ' this metre text.
                                                    If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                                                        sPnt_x0 = sPnt_x0 * -1
                                                        sPnt_y0 = sPnt_y0 * -1
                                                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                    ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                                                        If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                                                            sPnt_x0 = sPnt_x0 * -1
                                                            sPnt_y0 = sPnt_y0 * -1
                                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                        Else
                                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                        End If
                                                    ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                                                        If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                                                            sPnt_x0 = sPnt_x0 * -1
                                                            sPnt_y0 = sPnt_y0 * -1
                                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                                        Else
                                                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                        End If
                                                    Else
                                                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                                    End If

                                                    i = UBound(sArrayJ)
                                                    sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " _
                                                                & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                                                    ReDim Preserve sArrayJ(i + 1)

                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                        End If
                    End If
                    ' The increment comes after all checks, so SetBckArray(LoopCnt - 1) on the
                    ' next pass is always the total stored on this one.
                    LoopCnt = LoopCnt + 1
                Loop


            End If


            '近隣作図
        ElseIf KinrinFlg = 1 AndAlso Kinrin IsNot Nothing Then
            '建物外壁の取り込み
            '塗りつぶしのある図形外壁線色を指定
            If ClrFlg = 1 Then
                ' Switches to colour record lc10 with ClrStr appended for the sl triangle records,
                ' then back to iCngLnType once they are written.
                i = UBound(sArrayJ)
                sArrayJ(i) = "lc10 " & ClrStr
                ReDim Preserve sArrayJ(i + 1)

                If stTriAngle IsNot Nothing Then
                    For j = 0 To UBound(stTriAngleSum)
                        ' Each sl record carries the triangle's two base points and then its top
                        ' point, six numbers in all.
                        sThis_x0 = stTriAngleSum(j).BasePntA.ptX
                        sThis_y0 = stTriAngleSum(j).BasePntA.ptY
                        sThis_x1 = stTriAngleSum(j).BasePntB.ptX
                        sThis_y1 = stTriAngleSum(j).BasePntB.ptY
                        sThis_xT = stTriAngleSum(j).TopPnt.ptX
                        sThis_yT = stTriAngleSum(j).TopPnt.ptY
                        i = UBound(sArrayJ)
                        sArrayJ(i) = "sl " & sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1 & " " & sThis_xT & " " & sThis_yT
                        ReDim Preserve sArrayJ(i + 1)
                    Next
                End If

                i = UBound(sArrayJ)
                sArrayJ(i) = "lc" & iCngLnType
                ReDim Preserve sArrayJ(i + 1)
            End If

            ' Sets the line colour for the neighbourhood segments whatever ClrFlg is.
            i = UBound(sArrayJ)
            sArrayJ(i) = "lc" & iCngLnType
            ReDim Preserve sArrayJ(i + 1)

            ' Every Kinrin entry is written as a line record, all-zero entries included; only the
            ' label and the dimension check for those.
            For j = 0 To UBound(Kinrin)
                sThis_x0 = Kinrin(j).stPoint.ptX
                sThis_y0 = Kinrin(j).stPoint.ptY
                sThis_x1 = Kinrin(j).enPoint.ptX
                sThis_y1 = Kinrin(j).enPoint.ptY

                i = UBound(sArrayJ)
                sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                ReDim Preserve sArrayJ(i + 1)

                If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                    ' Only segments of at least 2000 units get the 近隣範囲 (neighbourhood range)
                    ' label.
                    If Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2) >= 2000 Then
                        sPnt_x0 = sThis_x1 - sThis_x0
                        sPnt_y0 = sThis_y1 - sThis_y0
                        sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                        sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                        SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                        SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                        ' 近隣範囲 is four characters, so with siTxtTypeW 2.5 and iScale 0.01 the
                        ' anchor moves 4 × 2.5 / 0.01 / 2 = 500 from the midpoint.
                        strDstcName = "近隣範囲"

                        If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                            sPnt_x0 = sPnt_x0 * -1
                            sPnt_y0 = sPnt_y0 * -1
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                        ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                            If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                                sPnt_x0 = sPnt_x0 * -1
                                sPnt_y0 = sPnt_y0 * -1
                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                            Else
                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                            End If
                        ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                            If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                                sPnt_x0 = sPnt_x0 * -1
                                sPnt_y0 = sPnt_y0 * -1
                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                            Else
                                sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                                sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                            End If
                        Else
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                        End If

                        i = UBound(sArrayJ)
                        sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                        ReDim Preserve sArrayJ(i + 1)


                        ' This dimension sits inside the >= 2000 label test and has no lt records
                        ' around it; otherwise it uses KinrinDst with the same LC-then-RC probe as
                        ' the setback dimension.
                        If bRikauDstncWrite = True Then
                            If Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2) > 2000 Then
                                sPnt_x0 = (sThis_x0 + sThis_x1) / 2
                                sPnt_y0 = (sThis_y0 + sThis_y1) / 2
                                sPnt_x1 = sPnt_x0 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * KinrinDst
                                sPnt_y1 = sPnt_y0 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * KinrinDst

                                dPnt1 = sPnt_x1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * 100
                                dPnt2 = sPnt_y1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * 100
                                dPnt0 = sPnt_x1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * -100
                                dY11 = sPnt_y1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * -100
                                subLtf = 0
                                For zp = 0 To UBound(OrgnLine)
                                    my_x0 = OrgnLine(zp).stPoint.ptX
                                    my_y0 = OrgnLine(zp).stPoint.ptY
                                    my_x1 = OrgnLine(zp).enPoint.ptX
                                    my_y1 = OrgnLine(zp).enPoint.ptY

                                    If MyCal.JdgLineIntSec(dPnt0, dY11, dPnt1, dPnt2, my_x0, my_y0, my_x1, my_y1) = True Then
                                        subLtf = 1
                                    End If
                                Next
                                If subLtf = 0 Then
                                    sPnt_x1 = sPnt_x0 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * KinrinDst
                                    sPnt_y1 = sPnt_y0 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * KinrinDst

                                    dPnt1 = sPnt_x1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * 100
                                    dPnt2 = sPnt_y1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * 100
                                    dPnt0 = sPnt_x1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtX * -100
                                    dY11 = sPnt_y1 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1)).amtY * -100
                                    subLtf = 0
                                    For zp = 0 To UBound(OrgnLine)
                                        my_x0 = OrgnLine(zp).stPoint.ptX
                                        my_y0 = OrgnLine(zp).stPoint.ptY
                                        my_x1 = OrgnLine(zp).enPoint.ptX
                                        my_y1 = OrgnLine(zp).enPoint.ptY

                                        If MyCal.JdgLineIntSec(dPnt0, dY11, dPnt1, dPnt2, my_x0, my_y0, my_x1, my_y1) = True Then
                                            subLtf = 2
                                        End If
                                    Next
                                End If
                                ' Same layout as the setback dimension: the line, two ticks, the
                                ' text and the end circles.
                                If subLtf >= 1 Then
                                    i = UBound(sArrayJ)
                                    sArrayJ(i) = sPnt_x0 & " " & sPnt_y0 & " " & sPnt_x1 & " " & sPnt_y1 '道路寸法
                                    ReDim Preserve sArrayJ(i + 1)

                                    t_x0 = sPnt_x1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000
                                    t_y0 = sPnt_y1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000
                                    t_x1 = sPnt_x1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000 * -1
                                    t_y1 = sPnt_y1 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000 * -1
                                    u_x0 = sPnt_x0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000
                                    u_y0 = sPnt_y0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000
                                    u_x1 = sPnt_x0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX * 1000 * -1
                                    u_y1 = sPnt_y0 + MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY * 1000 * -1

                                    i = UBound(sArrayJ)
                                    sArrayJ(i) = t_x0 & " " & t_y0 & " " & t_x1 & " " & t_y1
                                    ReDim Preserve sArrayJ(i + 1)

                                    i = UBound(sArrayJ)
                                    sArrayJ(i) = u_x0 & " " & u_y0 & " " & u_x1 & " " & u_y1
                                    ReDim Preserve sArrayJ(i + 1)


                                    ' The text is KinrinDst in metres through plain ToString:
                                    ' 10000 gives 10m and 12500 gives 12.5m.
                                    strDstcName = (KinrinDst / 1000).ToString & "m"
                                    dX = sPnt_x1 - sPnt_x0
                                    dY = sPnt_y1 - sPnt_y0
                                    dX1 = (sPnt_x0 + sPnt_x1) / 2
                                    dY1 = (sPnt_y0 + sPnt_y1) / 2
                                    SiteXB = MyCal.AxisToUnitC(sPnt_x0, sPnt_y0, sPnt_x1, sPnt_y1).amtX
                                    SiteYB = MyCal.AxisToUnitC(sPnt_x0, sPnt_y0, sPnt_x1, sPnt_y1).amtY

                                    ' Quarter-length shift as in the setback dimension; 10m is 3
                                    ' characters, so with siTxtTypeW 2.5 and iScale 0.01 the
                                    ' anchor moves 187.5.
                                    If dX <= 0 And dY < 0 Then
                                        dX = dX * -1
                                        dY = dY * -1
                                        dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                        dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                    ElseIf dX > 0 And dY < 0 Then
                                        If Math.Abs(dY / dX) > 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                        Else
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                        End If
                                    ElseIf dX < 0 And dY >= 0 Then
                                        If Math.Abs(dY / dX) < 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                                        Else
                                            dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                            dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                        End If
                                    Else
                                        dX1 = dX1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                        dY1 = dY1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                                    End If

                                    ' Grows first and writes the old tail slot afterwards, as the
                                    ' setback dimension does.
                                    i = UBound(sArrayJ)
                                    ReDim Preserve sArrayJ(i + 1)

                                    sArrayJ(i) = "ch " & dX1 & " " & dY1 & " " & dX & " " & dY & " " & Chr(34) & strDstcName

                                    i = UBound(sArrayJ)
                                    ' End circles use the same radius formula as the setback
                                    ' dimension.
                                    sArrayJ(i) = "ci " & sPnt_x0 & " " & sPnt_y0 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(i + 1)

                                    i = UBound(sArrayJ)
                                    sArrayJ(i) = "ci " & sPnt_x1 & " " & sPnt_y1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                                    ReDim Preserve sArrayJ(i + 1)


                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Corner arcs: CInt rounds halves to even, so a KinrinDst of 2500.5 gives a radius of
            ' 2500. Each consecutive pair of Kinrin segments is joined by an arc from the end of
            ' one to the start of the next, centred on the end point of stLineM at the same index
            ' j.
            MaxR = CInt(KinrinDst)
            zp = 0
            For j = 0 To UBound(Kinrin) - 1

                my_xT = stLineM(j).enPoint.ptX
                my_yT = stLineM(j).enPoint.ptY
                my_x0 = Kinrin(j).enPoint.ptX
                my_y0 = Kinrin(j).enPoint.ptY
                my_x1 = Kinrin(j + 1).stPoint.ptX
                my_y1 = Kinrin(j + 1).stPoint.ptY

                ' No arc when the two points coincide within 0.1 in both x and y, since the
                ' segments already meet, or when either point is exactly (0,0).
                If (Math.Abs(my_x0 - my_x1) < 0.1 And Math.Abs(my_y0 - my_y1) < 0.1) Or
                    (my_x0 = 0 And my_y0 = 0) Or (my_x1 = 0 And my_y1 = 0) Then
                Else
                    ' Angle of p0 about the centre, matching Math.Atan2 over (-π, π] except that
                    ' an offset under 0.1 on one axis snaps the result to a multiple of π/2.
                    ' Example: centre (0,0) and p0 (-1000,-1000) give |atan(1)| = π/4, then π/4 -
                    ' π = -3π/4.
                    If Math.Abs(my_x0 - my_xT) < 0.1 Then
                        If my_y0 > my_yT Then
                            Rad1 = PI * 0.5
                        ElseIf my_y0 < my_yT Then
                            Rad1 = PI * -0.5
                        End If
                    ElseIf Math.Abs(my_y0 - my_yT) < 0.1 Then
                        If my_x0 > my_xT Then
                            Rad1 = PI * 0
                        ElseIf my_x0 < my_xT Then
                            Rad1 = PI * 1
                        End If
                    Else
                        Rad1 = Math.Abs(Math.Atan((my_y0 - my_yT) / (my_x0 - my_xT)))
                        If my_x0 - my_xT < 0 And my_y0 - my_yT >= 0 Then
                            Rad1 = PI - Rad1
                        ElseIf my_x0 - my_xT >= 0 And my_y0 - my_yT < 0 Then
                            Rad1 = Rad1 * -1
                        ElseIf my_x0 - my_xT < 0 And my_y0 - my_yT < 0 Then
                            Rad1 = Rad1 - PI
                        End If
                    End If
                    ' Rad2 is found the same way for p1, the start of the next segment.
                    If Math.Abs(my_x1 - my_xT) < 0.1 Then
                        If my_y1 > my_yT Then
                            Rad2 = PI * 0.5
                        ElseIf my_y1 < my_yT Then
                            Rad2 = PI * -0.5
                        End If
                    ElseIf Math.Abs(my_y1 - my_yT) < 0.1 Then
                        If my_x1 > my_xT Then
                            Rad2 = PI * 0
                        ElseIf my_x1 < my_xT Then
                            Rad2 = PI * 1
                        End If

                    Else
                        Rad2 = Math.Abs(Math.Atan((my_y1 - my_yT) / (my_x1 - my_xT)))
                        If my_x1 - my_xT < 0 And my_y1 - my_yT >= 0 Then
                            Rad2 = PI - Rad2
                        ElseIf my_x1 - my_xT >= 0 And my_y1 - my_yT < 0 Then
                            Rad2 = Rad2 * -1
                        ElseIf my_x1 - my_xT < 0 And my_y1 - my_yT < 0 Then
                            Rad2 = Rad2 - PI
                        End If

                    End If

                    If ClrFlg = 1 Then

                        ' Filled sector: adding 2π to a negative Rad1 lifts it above Rad2, so Rad1
                        ' = -π/2 and Rad2 = π give |-π/2 + 2π - π| = π/2, a quarter turn from Rad2
                        ' to Rad1. When both are negative the 2π terms cancel, and otherwise the
                        ' sweep is plain |Rad1 - Rad2|.
                        i = UBound(sArrayJ)
                        sArrayJ(i) = "lc10 " & ClrStr
                        ReDim Preserve sArrayJ(i + 1)


                        '塗りつぶしレイヤに円弧を描画  ランダムなため　レイヤ番号を10
                        '円弧の角度調整処理

                        If Rad1 < 0 And Rad2 < 0 Then
                            tmpDbl = Math.Abs(Rad1 + PI * 2 - (Rad2 + PI * 2))
                        ElseIf Rad1 < 0 Then
                            tmpDbl = Math.Abs(Rad1 + PI * 2 - Rad2)
                        Else
                            tmpDbl = Math.Abs(Rad1 - Rad2)
                        End If
                        i = UBound(sArrayJ)
                        ' The sc record takes the centre, radius MaxR, the values 1 and 0, start
                        ' angle Rad2 and sweep tmpDbl in radians, and 5; the colour is set back to
                        ' iCngLnType after it.
                        sArrayJ(i) = "sc " & my_xT & " " & my_yT & " " & MaxR & " " & 1 & " " & 0 & " " & Rad2 & " " & tmpDbl & " " & 5

                        ReDim Preserve sArrayJ(i + 1)
                        i = UBound(sArrayJ)
                        sArrayJ(i) = "lc" & iCngLnType
                        ReDim Preserve sArrayJ(i + 1)
                    End If

                    ' Degrees are needed for the ci arc, which runs from Rad2 to Rad1 with radius
                    ' MaxR; the sc record had to be written first because it takes the radian
                    ' values.
                    Rad2 = MyCal.RadToDeg(Rad2)
                    Rad1 = MyCal.RadToDeg(Rad1)
                    i = UBound(sArrayJ)
                    sArrayJ(i) = "ci " & my_xT & " " & my_yT & " " & MaxR & " " & Rad2 & " " & Rad1
                    ReDim Preserve sArrayJ(i + 1)
                    zp = zp + 1

                End If
            Next
            ' Closing corner: the last Kinrin end is joined back to the first Kinrin start,
            ' centred on the end point of the last stLineM entry, with the same skip test, angle
            ' rules and records as in the loop.
            my_xT = stLineM(UBound(stLineM)).enPoint.ptX
            my_yT = stLineM(UBound(stLineM)).enPoint.ptY
            my_x0 = Kinrin(UBound(Kinrin)).enPoint.ptX
            my_y0 = Kinrin(UBound(Kinrin)).enPoint.ptY
            my_x1 = Kinrin(0).stPoint.ptX
            my_y1 = Kinrin(0).stPoint.ptY

            If (Math.Abs(my_x0 - my_x1) < 0.1 And Math.Abs(my_y0 - my_y1) < 0.1) Or
                    (my_x0 = 0 And my_y0 = 0) Or (my_x1 = 0 And my_y1 = 0) Then
            Else

                ' Same angle computation as in the loop, for the wrap-around pair.
                If Math.Abs(my_x0 - my_xT) < 0.1 Then
                    If my_y0 > my_yT Then
                        Rad1 = PI * 0.5
                    ElseIf my_y0 < my_yT Then
                        Rad1 = PI * -0.5
                    End If
                ElseIf Math.Abs(my_y0 - my_yT) < 0.1 Then
                    If my_x0 > my_xT Then
                        Rad1 = PI * 0
                    ElseIf my_x0 < my_xT Then
                        Rad1 = PI * 1
                    End If
                Else
                    Rad1 = Math.Abs(Math.Atan((my_y0 - my_yT) / (my_x0 - my_xT)))
                    If my_x0 - my_xT < 0 And my_y0 - my_yT >= 0 Then
                        Rad1 = PI - Rad1
                    ElseIf my_x0 - my_xT >= 0 And my_y0 - my_yT < 0 Then
                        Rad1 = Rad1 * -1
                    ElseIf my_x0 - my_xT < 0 And my_y0 - my_yT < 0 Then
                        Rad1 = Rad1 - PI
                    End If
                End If
                If Math.Abs(my_x1 - my_xT) < 0.1 Then
                    If my_y1 > my_yT Then
                        Rad2 = PI * 0.5
                    ElseIf my_y1 < my_yT Then
                        Rad2 = PI * -0.5
                    End If
                ElseIf Math.Abs(my_y1 - my_yT) < 0.1 Then
                    If my_x1 > my_xT Then
                        Rad2 = PI * 0
                    ElseIf my_x1 < my_xT Then
                        Rad2 = PI * 1
                    End If

                Else
                    Rad2 = Math.Abs(Math.Atan((my_y1 - my_yT) / (my_x1 - my_xT)))
                    If my_x1 - my_xT < 0 And my_y1 - my_yT >= 0 Then
                        Rad2 = PI - Rad2
                    ElseIf my_x1 - my_xT >= 0 And my_y1 - my_yT < 0 Then
                        Rad2 = Rad2 * -1
                    ElseIf my_x1 - my_xT < 0 And my_y1 - my_yT < 0 Then
                        Rad2 = Rad2 - PI
                    End If

                End If

                ' Fill sector for the closing corner, built exactly as in the loop.
                If ClrFlg = 1 Then

                    i = UBound(sArrayJ)
                    sArrayJ(i) = "lc10 " & ClrStr
                    ReDim Preserve sArrayJ(i + 1)

                    '塗りつぶしレイヤに円弧を描画
                    '円弧の角度調整処理

                    If Rad1 < 0 And Rad2 < 0 Then
                        tmpDbl = Math.Abs(Rad1 + PI * 2 - (Rad2 + PI * 2))
                    ElseIf Rad1 < 0 Then
                        tmpDbl = Math.Abs(Rad1 + PI * 2 - Rad2)
                    Else
                        tmpDbl = Math.Abs(Rad1 - Rad2)
                    End If
                    i = UBound(sArrayJ)
                    sArrayJ(i) = "sc " & my_xT & " " & my_yT & " " & MaxR & " " & 1 & " " & 0 & " " & Rad2 & " " & tmpDbl & " " & 5

                    ReDim Preserve sArrayJ(i + 1)
                    i = UBound(sArrayJ)
                    sArrayJ(i) = "lc" & iCngLnType
                    ReDim Preserve sArrayJ(i + 1)
                End If

                ' Converted to degrees for the outline arc, again after the radian fill record.
                Rad2 = MyCal.RadToDeg(Rad2)
                Rad1 = MyCal.RadToDeg(Rad1)
                i = UBound(sArrayJ)
                sArrayJ(i) = "ci " & my_xT & " " & my_yT & " " & MaxR & " " & Rad2 & " " & Rad1
                ReDim Preserve sArrayJ(i + 1)
                zp = zp + 1

            End If

        End If

        ' Road width output: entries of stRoadOppLine and stRoadWideLine with a start x of exactly
        ' 0 count as empty. Each stRoadWideLine segment also gets its rounded length as text and a
        ' circle at each end, with no minimum length.
        If bRoadWideWrite = True Then
            For j = 0 To UBound(stRoadOppLine)
                If stRoadOppLine(j).stPoint.ptX <> 0 Then
                    sThis_x0 = stRoadOppLine(j).stPoint.ptX
                    sThis_y0 = stRoadOppLine(j).stPoint.ptY
                    sThis_x1 = stRoadOppLine(j).enPoint.ptX
                    sThis_y1 = stRoadOppLine(j).enPoint.ptY
                    i = UBound(sArrayJ)
                    sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                    ReDim Preserve sArrayJ(i + 1)
                End If
            Next

            For j = 0 To UBound(stRoadWideLine)
                If stRoadWideLine(j).stPoint.ptX <> 0 Then
                    sThis_x0 = stRoadWideLine(j).stPoint.ptX
                    sThis_y0 = stRoadWideLine(j).stPoint.ptY
                    sThis_x1 = stRoadWideLine(j).enPoint.ptX
                    sThis_y1 = stRoadWideLine(j).enPoint.ptY
                    i = UBound(sArrayJ)
                    sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                    ReDim Preserve sArrayJ(i + 1)

                    '道路幅員テキスト作図
                    sPnt1 = Math.Sqrt((sThis_x1 - sThis_x0) ^ 2 + (sThis_y1 - sThis_y0) ^ 2)
                    ' Math.Round to 0 decimals rounds halves to even, so 3999.5 and 4000.5 both
                    ' become 4000; the rounded value's ToString is both the text and the basis of
                    ' its width.
                    sPnt1 = Math.Round(sPnt1, 0)
                    sPnt_x0 = sThis_x1 - sThis_x0
                    sPnt_y0 = sThis_y1 - sThis_y0
                    sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                    sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                    SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                    SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                    ' Same reversal rule with a quarter-length shift: a 4000 label has 4
                    ' characters, so with siTxtTypeW 2.5 and iScale 0.01 the anchor moves 250.
                    If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                        sPnt_x0 = sPnt_x0 * -1
                        sPnt_y0 = sPnt_y0 * -1
                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                    ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                        If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                            sPnt_x0 = sPnt_x0 * -1
                            sPnt_y0 = sPnt_y0 * -1
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                        Else
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                        End If
                    ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                        If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                            sPnt_x0 = sPnt_x0 * -1
                            sPnt_y0 = sPnt_y0 * -1
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2
                        Else
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                        End If
                    Else
                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(sPnt1.ToString) * siTxtTypeW) / iScale)) / 2) / 2 * -1
                    End If

                    i = UBound(sArrayJ)
                    ReDim Preserve sArrayJ(i + 1)

                    ' The text is sPnt1 itself, the length in drawing units with no separators or
                    ' unit.
                    sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & sPnt1

                    i = UBound(sArrayJ)
                    ' End circles sit on the road-width segment's own end points, since there is
                    ' no derived dimension line here.
                    sArrayJ(i) = "ci " & sThis_x0 & " " & sThis_y0 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                    ReDim Preserve sArrayJ(i + 1)

                    i = UBound(sArrayJ)
                    sArrayJ(i) = "ci " & sThis_x1 & " " & sThis_y1 & " " & siTxtTypeH / 10 / iScale * 2 & " " & 0 & " " & 360
                    ReDim Preserve sArrayJ(i + 1)
                End If
            Next

        End If

        'Cntr作図
        If bRoadCntrWrite = True AndAlso stRoadCntr IsNot Nothing Then

            ' Centre lines use line type 6, and nothing inside this block resets it; the type 1
            ' record written right after the block does that for everything that follows.
            i = UBound(sArrayJ)
            sArrayJ(i) = "lt" & 6
            ReDim Preserve sArrayJ(i + 1)

            For j = 0 To UBound(stRoadCntr)

                sThis_x0 = stRoadCntr(j).stPoint.ptX
                sThis_y0 = stRoadCntr(j).stPoint.ptY
                sThis_x1 = stRoadCntr(j).enPoint.ptX
                sThis_y1 = stRoadCntr(j).enPoint.ptY
                i = UBound(sArrayJ)
                sArrayJ(i) = sThis_x0 & " " & sThis_y0 & " " & sThis_x1 & " " & sThis_y1
                ReDim Preserve sArrayJ(i + 1)

                If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                    sPnt_x0 = sThis_x1 - sThis_x0
                    sPnt_y0 = sThis_y1 - sThis_y0
                    sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                    sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                    SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                    SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                    ' Every non-zero centre line is labelled 道路中心線 (road centre line), with no
                    ' length threshold; its five characters with siTxtTypeW 2.5 and iScale 0.01
                    ' move the anchor 5 × 2.5 / 0.01 / 2 = 625.
                    strDstcName = "道路中心線"

                    If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                        sPnt_x0 = sPnt_x0 * -1
                        sPnt_y0 = sPnt_y0 * -1
                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                    ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                        If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                            sPnt_x0 = sPnt_x0 * -1
                            sPnt_y0 = sPnt_y0 * -1
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                        Else
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                        End If
                    ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                        If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                            sPnt_x0 = sPnt_x0 * -1
                            sPnt_y0 = sPnt_y0 * -1
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2)
                        Else
                            sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                            sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                        End If
                    Else
                        sPnt_x1 = sPnt_x1 + ((SiteXB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                        sPnt_y1 = sPnt_y1 + ((SiteYB * ((Len(strDstcName.ToString) * siTxtTypeW) / iScale)) / 2) * -1
                    End If


                    i = UBound(sArrayJ)
                    sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                    ReDim Preserve sArrayJ(i + 1)
                End If
            Next
        End If

        ' Written every time, so the area and boundary records below always follow a line type of
        ' 1.
        i = UBound(sArrayJ)
        sArrayJ(i) = "lt" & 1
        ReDim Preserve sArrayJ(i + 1)

        'サイト面積作図
        If bSiteSumWrite = True AndAlso iLine IsNot Nothing Then '測量線データの有無で判定

            '測量線データの面積をm2単位で求める
            dArea = Math.Abs(ChckWork.AreaCal(iLine) / (10 ^ 6))
            ' The label position is the mean of the iLine start points, leaving out those exactly
            ' at (0,0); j counts the points used. For start points (0,0), (10000,0), (10000,8000),
            ' (0,8000) only three count, giving about (6666.7, 5333.3).
            j = 0
            x_Average = 0
            y_Average = 0
            For k = 0 To UBound(iLine)
                sThis_x0 = iLine(k).stPoint.ptX
                sThis_y0 = iLine(k).stPoint.ptY

                If Not (sThis_x0 = 0 And sThis_y0 = 0) Then
                    x_Average = x_Average + sThis_x0
                    y_Average = y_Average + sThis_y0
                    j = j + 1
                End If
            Next

            ' With no usable start point j is 0 and no area label is written.
            If Not (j = 0) Then
                sPnt_x0 = x_Average / j
                sPnt_y0 = y_Average / j
                ' Format #,##0.00 gives two decimals and thousands separators: an area of 1234.5
                ' reads 敷地面積：1,234.50㎡ followed by a space.
                strDstcName = "敷地面積：" & Format(dArea, "#,##0.00") & "㎡ "

                '集計作図
                sPnt_x0 = sPnt_x0 - (((6 * siTxtTypeW + (Len(Format(dArea, "#,##0.00").ToString) * siTxtTypeW) / 2) / iScale) / 2)
                ' The anchor was moved left by half the estimated width: 6 × siTxtTypeW for the
                ' six full-width characters 敷地面積：and ㎡, plus half a width per character of the
                ' number. For 1,234.50 (8 characters), siTxtTypeW 2.5 and iScale 0.01 that is (15
                ' + 10) / 0.01 / 2 = 1250. Only x is moved and the direction fields are 0 0.
                i = UBound(sArrayJ)
                sArrayJ(i) = "ch " & sPnt_x0 & " " & sPnt_y0 & " " & 0 & " " & 0 & " " & Chr(34) & strDstcName
                ReDim Preserve sArrayJ(i + 1)
            End If
        End If

        '隣地境界作図
        If bKyoukaiName = True Or bSitePntWrite = True Then
            ' Boundary output for the survey lines in iLine: a length label when bKyoukaiName is
            ' True and a vertex circle when bSitePntWrite is True; either flag alone enables this
            ' block.
            If iLine IsNot Nothing Then
                For j = 0 To UBound(iLine)
                    sThis_x0 = iLine(j).stPoint.ptX
                    sThis_y0 = iLine(j).stPoint.ptY
                    sThis_x1 = iLine(j).enPoint.ptX
                    sThis_y1 = iLine(j).enPoint.ptY

                    ' dmySngl is the segment's Euclidean length, used only for the label text.
                    dmySngl = Math.Sqrt(((sThis_x1 - sThis_x0) ^ 2) + ((sThis_y1 - sThis_y0) ^ 2))
                    '隣地境界線　勝手道路判定
                    If bKyoukaiName = True Then
                        If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                            sPnt_x0 = sThis_x1 - sThis_x0
                            sPnt_y0 = sThis_y1 - sThis_y0
                            sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                            sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                            SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                            SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                            ' dLoadWide is read at the same index as iLine: BorderType.PROPER
                            ' gives 隣地境界線 (adjacent-land boundary), any other value 道路境界線 (road
                            ' boundary). Both have five full-width characters, a space and the
                            ' length, so fixWH = (5W + (digits + 1) × W/2) / iScale / 2. A length
                            ' of 12345.6 formats as 12,346 (6 characters); with W 2.5 and iScale
                            ' 0.01 that gives (12.5 + 8.75) / 0.01 / 2 = 1062.5.
                            If dLoadWide(j) = BorderType.PROPER Then
                                strDstcName = "隣地境界線 " & Format(dmySngl, "#,##0")
                                fixWH = 5 * siTxtTypeW + ((Len(Format(dmySngl, "#,##0").ToString) + 1) * siTxtTypeW) / 2
                                fixWH = (fixWH / iScale) / 2
                            Else
                                strDstcName = "道路境界線 " & Format(dmySngl, "#,##0")
                                fixWH = 5 * siTxtTypeW + ((Len(Format(dmySngl, "#,##0").ToString) + 1) * siTxtTypeW) / 2
                                fixWH = (fixWH / iScale) / 2
                            End If

                            ' Same reversal rule as the other labels, moving the anchor by the
                            ' precomputed fixWH along the AxisToUnitC components.
                            If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                                sPnt_x0 = sPnt_x0 * -1
                                sPnt_y0 = sPnt_y0 * -1
                                sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                            ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                                If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                                    sPnt_x0 = sPnt_x0 * -1
                                    sPnt_y0 = sPnt_y0 * -1
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                                Else
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                                End If
                            ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                                If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                                    sPnt_x0 = sPnt_x0 * -1
                                    sPnt_y0 = sPnt_y0 * -1
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                                Else
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                                End If
                            Else
                                sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                            End If

                            i = UBound(sArrayJ)
                            sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " _
                            & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                            ReDim Preserve sArrayJ(i + 1)

                        End If
                    End If
                    '頂点作図
                    If bSitePntWrite = True Then
                        ' Vertex marks are full circles of radius SitePntR / 2 at each iLine start
                        ' point; end points are not marked separately.
                        i = UBound(sArrayJ)
                        sArrayJ(i) = "ci " & sThis_x0 & " " & sThis_y0 & " " & (SitePntR / 2) & " 0 " & 360
                        ReDim Preserve sArrayJ(i + 1)
                    End If
                Next
            End If

            ' Corner-cut lines in stSumikir get the same label and vertex handling, but the label
            ' is the formatted length alone.
            If stSumikir IsNot Nothing Then
                For j = 0 To UBound(stSumikir)
                    sThis_x0 = stSumikir(j).stPoint.ptX
                    sThis_y0 = stSumikir(j).stPoint.ptY
                    sThis_x1 = stSumikir(j).enPoint.ptX
                    sThis_y1 = stSumikir(j).enPoint.ptY

                    dmySngl = Math.Sqrt(((sThis_x1 - sThis_x0) ^ 2) + ((sThis_y1 - sThis_y0) ^ 2))
                    If bKyoukaiName = True Then
                        If Not (sThis_x0 = 0 And sThis_y0 = 0 And sThis_x1 = 0 And sThis_y1 = 0) Then
                            sPnt_x0 = sThis_x1 - sThis_x0
                            sPnt_y0 = sThis_y1 - sThis_y0
                            sPnt_x1 = (sThis_x0 + sThis_x1) / 2
                            sPnt_y1 = (sThis_y0 + sThis_y1) / 2

                            SiteXB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtX
                            SiteYB = MyCal.AxisToUnitC(sThis_x0, sThis_y0, sThis_x1, sThis_y1).amtY

                            ' fixWH counts every character of the number at half a width: 3,500 (5
                            ' characters) with W 2.5 and iScale 0.01 gives 5 × 2.5 / 2 / 0.01 / 2
                            ' = 312.5.
                            strDstcName = Format(dmySngl, "#,##0")

                            fixWH = (Len(strDstcName) * siTxtTypeW) / 2
                            fixWH = (fixWH / iScale) / 2

                            If sPnt_x0 <= 0 And sPnt_y0 < 0 Then
                                sPnt_x0 = sPnt_x0 * -1
                                sPnt_y0 = sPnt_y0 * -1
                                sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                            ElseIf sPnt_x0 > 0 And sPnt_y0 < 0 Then
                                If Math.Abs(sPnt_y0 / sPnt_x0) > 1 Then
                                    sPnt_x0 = sPnt_x0 * -1
                                    sPnt_y0 = sPnt_y0 * -1
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                                Else
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                                End If
                            ElseIf sPnt_x0 < 0 And sPnt_y0 >= 0 Then
                                If Math.Abs(sPnt_y0 / sPnt_x0) < 1 Then
                                    sPnt_x0 = sPnt_x0 * -1
                                    sPnt_y0 = sPnt_y0 * -1
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH)
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH)
                                Else
                                    sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                    sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                                End If
                            Else
                                sPnt_x1 = sPnt_x1 + (SiteXB * fixWH) * -1
                                sPnt_y1 = sPnt_y1 + (SiteYB * fixWH) * -1
                            End If

                            i = UBound(sArrayJ)
                            sArrayJ(i) = "ch " & sPnt_x1 & " " & sPnt_y1 & " " _
                            & sPnt_x0 & " " & sPnt_y0 & " " & Chr(34) & strDstcName
                            ReDim Preserve sArrayJ(i + 1)

                        End If
                    End If
                    ' Vertex circles for stSumikir use the same radius and start-point rule as for
                    ' iLine.
                    If bSitePntWrite = True Then
                        i = UBound(sArrayJ)
                        sArrayJ(i) = "ci " & sThis_x0 & " " & sThis_y0 & " " & (SitePntR / 2) & " 0 " & 360
                        ReDim Preserve sArrayJ(i + 1)
                    End If
                Next

            End If
        End If

        ' Writes the closing # into the empty tail slot that every append left behind, so the list
        ' ends with #.
        i = UBound(sArrayJ)
        sArrayJ(i) = "#"

        ' WriteAllLines replaces any existing file at sFilePathJ; Encoding.Default is the
        ' runtime's default encoding, so the Japanese labels are saved in whatever code page that
        ' resolves to.
        File.WriteAllLines(sFilePathJ, sArrayJ, Encoding.Default)

    End Sub

End Class
