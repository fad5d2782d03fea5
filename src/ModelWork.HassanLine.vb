' Builds the outline geometry for range markings around road centre lines, storing the results in
' the class's stHassan* arrays. It first links each border entry in iBorderC to a road in
' stRoadType by a running group index. It copies the matching centre-line segments into stHassanMM
' and offsets them sideways by 5000 and 10000 into stHassanM5 and stHassanM10. For each road end
' of type OPEN, it then sweeps 26 rays in 3-degree steps from the origin segment's end point and
' intersects them with the extended road line. The resulting points are chained into 25-segment
' curves in the L* (start end) and R* (finish end) arrays.
Option Strict Off
Imports System.Math
Imports ClassLibraryThings

Partial Public Class ModelWork

#Region "範囲標示の設定"
    ''' <summary>
    ''' Reads stRoadType, iBorderC, stNewC2Line and iNewLine, and expects them to be filled
    ''' beforehand. Every stHassan* array is re-dimensioned here, so results from a previous call
    ''' are discarded. stRotateL and stRotateR are rebuilt for each road, so after the call they
    ''' hold only the rays of the last OPEN road processed.
    ''' </summary>
    Public Sub HassanLine()
        Dim i, j, k, l, n As Integer
        Dim BrdNumCnt As Integer
        '
        Dim cnt As Integer
        Dim RdNum, iBrdNum() As Integer
        Dim ShunNumsw() As Boolean
        '
        Dim x1, y1, x2, y2, x3, y3, x4, y4, x5, y5, x6, y6, x7, y7 As Double
        ' vc receives the values yielded by the MyCal enumerations; vcc holds the 3-degree step
        ' converted to radians.
        Dim vc, vcc As Double
        '
        '★範囲表示用
        Dim u0() As Double
        '
        ReDim u0(3)
        ' Every stHassan* array gets one entry per road, so index j in stRoadType lines up with
        ' index j in each of them.
        RdNum = UBound(stRoadType)
        ReDim stHassanMM(RdNum)
        ReDim stHassanM5(RdNum)
        ReDim stHassanM10(RdNum)
        '
        ReDim stHassanLM(RdNum)
        ReDim stHassanL5(RdNum)
        ReDim stHassanL10(RdNum)
        ReDim stHassanRM(RdNum)
        ReDim stHassanR5(RdNum)
        ReDim stHassanR10(RdNum)
        '
        For i = 0 To RdNum
            ' Each centre-line record starts with a single line slot, so that the UBound test
            ' later in the method and the single-line branch can write to stLine(0) without
            ' re-dimensioning.
            ReDim stHassanMM(i).stLine(0)
            ReDim stHassanM5(i).stLine(0)
            ReDim stHassanM10(i).stLine(0)
        Next
        ' iBrdNum(i) is the number of non-4 codes up to and including entry i, minus one, so a
        ' code-4 entry shares the group index of the entry before it. For example, iBorderC =
        ' {2,4,5,2} gives iBrdNum = {0,0,1,2}; a leading 4 would give -1.
        BrdNumCnt = UBound(iBorderC)
        ReDim iBrdNum(BrdNumCnt)
        ReDim ShunNumsw(BrdNumCnt)
        cnt = 0
        For i = 0 To BrdNumCnt
            If iBorderC(i) <> 4 Then
                cnt += 1
            End If
            iBrdNum(i) = cnt - 1
        Next i
        '道路中心線の始終確認のフラグ
        For j = 0 To BrdNumCnt - 1
            ' An entry is flagged when the following entry has code 4, meaning the centre line for
            ' this group continues into a second segment at i + 1.
            If iBorderC(j + 1) = 4 Then    '始点か終端か。
                ShunNumsw(j) = True
            Else
                ShunNumsw(j) = False
            End If
        Next j
        ' The last entry has no successor, so it can never have a continuation.
        ShunNumsw(BrdNumCnt) = False
        '
        k = 0
        ' n duplicates RdNum; both are the last road index.
        n = UBound(stRoadType)
        For i = 0 To BrdNumCnt
            ' Only codes 2 and 5 place a centre line. With {2,4,5,2}, entry 0 (flagged) gives a
            ' two-segment line from stNewC2Line(0) and (1), while entries 2 and 3 each give a
            ' single segment.
            If iBorderC(i) = 2 Or iBorderC(i) = 5 Then    '道-道70　又は道-橋
                For j = 0 To n
                    ' More than one road can share a group index; each of them receives a copy of
                    ' the same segments.
                    If iBrdNum(i) = stRoadType(j).iBrdNum Then    '道路線と道路中心線が一致しているか
                        ' Roads with FUKURO at both ends are skipped and keep their single default
                        ' line slot.
                        If Not (stRoadType(j).EdgTypeSt = RoadEdgeType.FUKURO And _
                            stRoadType(j).EdgTypeEn = RoadEdgeType.FUKURO) Then    '状態4の歩道範囲は無し
                            If ShunNumsw(i) = True Then
                                ' ReDim without Preserve clears the slot set up at the start, and
                                ' both segments are written straight after. M5 and M10 are resized
                                ' to match, because the offset pass reads the size from stHassanMM
                                ' only.
                                ReDim stHassanMM(j).stLine(1)
                                ReDim stHassanM5(j).stLine(1)
                                ReDim stHassanM10(j).stLine(1)
                                stHassanMM(j).stLine(0).stPoint.ptX = stNewC2Line(i).stPoint.ptX
                                stHassanMM(j).stLine(0).stPoint.ptY = stNewC2Line(i).stPoint.ptY
                                stHassanMM(j).stLine(0).enPoint.ptX = stNewC2Line(i).enPoint.ptX
                                stHassanMM(j).stLine(0).enPoint.ptY = stNewC2Line(i).enPoint.ptY
                                stHassanMM(j).stLine(1).stPoint.ptX = stNewC2Line(i + 1).stPoint.ptX
                                stHassanMM(j).stLine(1).stPoint.ptY = stNewC2Line(i + 1).stPoint.ptY
                                stHassanMM(j).stLine(1).enPoint.ptX = stNewC2Line(i + 1).enPoint.ptX
                                stHassanMM(j).stLine(1).enPoint.ptY = stNewC2Line(i + 1).enPoint.ptY
                                ' The origin segment comes from iNewLine at the group index rather
                                ' than the entry index, so both segments of a continued line share
                                ' one origin.
                                stHassanMM(j).stOrigin.stPoint.ptX = iNewLine(iBrdNum(i)).stPoint.ptX
                                stHassanMM(j).stOrigin.stPoint.ptY = iNewLine(iBrdNum(i)).stPoint.ptY
                                stHassanMM(j).stOrigin.enPoint.ptX = iNewLine(iBrdNum(i)).enPoint.ptX
                                stHassanMM(j).stOrigin.enPoint.ptY = iNewLine(iBrdNum(i)).enPoint.ptY
                                ' The road axis runs from the end point of StRdEg to the end point
                                ' of EnRdEg; the rotation stage extends this axis and uses it as
                                ' the target line.
                                stHassanMM(j).stRoad.stPoint.ptX = stRoadType(j).StRdEg.enPoint.ptX
                                stHassanMM(j).stRoad.stPoint.ptY = stRoadType(j).StRdEg.enPoint.ptY
                                stHassanMM(j).stRoad.enPoint.ptX = stRoadType(j).EnRdEg.enPoint.ptX
                                stHassanMM(j).stRoad.enPoint.ptY = stRoadType(j).EnRdEg.enPoint.ptY
                            Else
                                ' Single-segment case: only stLine(0) is written; M5 and M10 keep
                                ' their one-slot size.
                                stHassanMM(j).stLine(0).stPoint.ptX = stNewC2Line(i).stPoint.ptX
                                stHassanMM(j).stLine(0).stPoint.ptY = stNewC2Line(i).stPoint.ptY
                                stHassanMM(j).stLine(0).enPoint.ptX = stNewC2Line(i).enPoint.ptX
                                stHassanMM(j).stLine(0).enPoint.ptY = stNewC2Line(i).enPoint.ptY
                                stHassanMM(j).stOrigin.stPoint.ptX = iNewLine(iBrdNum(i)).stPoint.ptX
                                stHassanMM(j).stOrigin.stPoint.ptY = iNewLine(iBrdNum(i)).stPoint.ptY
                                stHassanMM(j).stOrigin.enPoint.ptX = iNewLine(iBrdNum(i)).enPoint.ptX
                                stHassanMM(j).stOrigin.enPoint.ptY = iNewLine(iBrdNum(i)).enPoint.ptY
                                stHassanMM(j).stRoad.stPoint.ptX = stRoadType(j).StRdEg.enPoint.ptX
                                stHassanMM(j).stRoad.stPoint.ptY = stRoadType(j).StRdEg.enPoint.ptY
                                stHassanMM(j).stRoad.enPoint.ptX = stRoadType(j).EnRdEg.enPoint.ptX
                                stHassanMM(j).stRoad.enPoint.ptY = stRoadType(j).EnRdEg.enPoint.ptY
                            End If
                            ' k counts the roads that were matched; it is reused as a scratch
                            ' index further down once this check is done.
                            k += 1
                        End If
                    End If
                Next j
            End If
        Next i
        '
        If k > 0 Then
            ' The offset pass runs over every road, including those not matched above, so each
            ' stHassanM5 slot gets a value whether or not its source line was filled.
            For i = 0 To n
                If UBound(stHassanMM(i).stLine) = 1 Then
                    For j = 0 To 1
                        x1 = stHassanMM(i).stLine(j).stPoint.ptX
                        y1 = stHassanMM(i).stLine(j).stPoint.ptY
                        x2 = stHassanMM(i).stLine(j).enPoint.ptX
                        y2 = stHassanMM(i).stLine(j).enPoint.ptY
                        l = 0
                        ' VecParaMoveLeft yields four values, start x, start y, end x and end y of
                        ' the shifted segment, which are collected in order into u0(0) to u0(3).
                        For Each vc In MyCal.VecParaMoveLeft(x1, y1, x2, y2, 5000)
                            u0(l) = vc
                            l += 1
                        Next vc
                        stHassanM5(i).stLine(j).stPoint.ptX = u0(0)
                        stHassanM5(i).stLine(j).stPoint.ptY = u0(1)
                        stHassanM5(i).stLine(j).enPoint.ptX = u0(2)
                        stHassanM5(i).stLine(j).enPoint.ptY = u0(3)
                    Next j
                Else
                    x1 = stHassanMM(i).stLine(0).stPoint.ptX
                    y1 = stHassanMM(i).stLine(0).stPoint.ptY
                    x2 = stHassanMM(i).stLine(0).enPoint.ptX
                    y2 = stHassanMM(i).stLine(0).enPoint.ptY
                    l = 0
                    ' The single-segment branch does the same 5000 shift for stLine(0) only.
                    For Each vc In MyCal.VecParaMoveLeft(x1, y1, x2, y2, 5000)
                        u0(l) = vc
                        l += 1
                    Next vc
                    stHassanM5(i).stLine(0).stPoint.ptX = u0(0)
                    stHassanM5(i).stLine(0).stPoint.ptY = u0(1)
                    stHassanM5(i).stLine(0).enPoint.ptX = u0(2)
                    stHassanM5(i).stLine(0).enPoint.ptY = u0(3)
                End If
            Next i
            '
            For i = 0 To n
                If UBound(stHassanMM(i).stLine) = 1 Then
                    For j = 0 To 1
                        x1 = stHassanMM(i).stLine(j).stPoint.ptX
                        y1 = stHassanMM(i).stLine(j).stPoint.ptY
                        x2 = stHassanMM(i).stLine(j).enPoint.ptX
                        y2 = stHassanMM(i).stLine(j).enPoint.ptY
                        l = 0
                        ' Same shift as above with a distance of 10000, written to stHassanM10.
                        For Each vc In MyCal.VecParaMoveLeft(x1, y1, x2, y2, 10000)
                            u0(l) = vc
                            l += 1
                        Next vc
                        stHassanM10(i).stLine(j).stPoint.ptX = u0(0)
                        stHassanM10(i).stLine(j).stPoint.ptY = u0(1)
                        stHassanM10(i).stLine(j).enPoint.ptX = u0(2)
                        stHassanM10(i).stLine(j).enPoint.ptY = u0(3)
                    Next j
                Else
                    x1 = stHassanMM(i).stLine(0).stPoint.ptX
                    y1 = stHassanMM(i).stLine(0).stPoint.ptY
                    x2 = stHassanMM(i).stLine(0).enPoint.ptX
                    y2 = stHassanMM(i).stLine(0).enPoint.ptY
                    l = 0
                    For Each vc In MyCal.VecParaMoveLeft(x1, y1, x2, y2, 10000)
                        u0(l) = vc
                        l += 1
                    Next vc
                    stHassanM10(i).stLine(0).stPoint.ptX = u0(0)
                    stHassanM10(i).stLine(0).stPoint.ptY = u0(1)
                    stHassanM10(i).stLine(0).enPoint.ptX = u0(2)
                    stHassanM10(i).stLine(0).enPoint.ptY = u0(3)
                End If
            Next i
            '----------
        End If
        Dim dr As Integer
        ' dr is the angular step in degrees between successive rotated rays.
        dr = 3
        Dim JyoNum As Integer
        ' 75 / 3 gives 25, so each sweep uses rays 0 to 25 (26 rays) covering 0 to 75 degrees, and
        ' each curve has 25 segments.
        JyoNum = 75 / dr
        ReDim stRotateL(JyoNum)
        ReDim stRotateR(JyoNum)
        RdNum = UBound(stHassanMM)
        ' With no roads, UBound is -1 and the loop below does not run; each L/R array is given one
        ' entry with one curve slot, so callers can still index element 0.
        If RdNum = -1 Then
            ReDim stHassanLM(0)
            ReDim stHassanL5(0)
            ReDim stHassanL10(0)
            '
            ReDim stHassanRM(0)
            ReDim stHassanR5(0)
            ReDim stHassanR10(0)
            '
            ReDim stHassanLM(0).stCarv(0)
            ReDim stHassanL5(0).stCarv(0)
            ReDim stHassanL10(0).stCarv(0)
            '
            ReDim stHassanRM(0).stCarv(0)
            ReDim stHassanR5(0).stCarv(0)
            ReDim stHassanR10(0).stCarv(0)
        End If
        For i = 0 To RdNum
            '
            ReDim stHassanLM(i).stCarv(JyoNum - 1)
            ReDim stHassanL5(i).stCarv(JyoNum - 1)
            ReDim stHassanL10(i).stCarv(JyoNum - 1)
            '
            ReDim stHassanRM(i).stCarv(JyoNum - 1)
            ReDim stHassanR5(i).stCarv(JyoNum - 1)
            ReDim stHassanR10(i).stCarv(JyoNum - 1)
            '
            x1 = stHassanMM(i).stOrigin.stPoint.ptX
            y1 = stHassanMM(i).stOrigin.stPoint.ptY
            x2 = stHassanMM(i).stOrigin.enPoint.ptX
            y2 = stHassanMM(i).stOrigin.enPoint.ptY
            x3 = stHassanMM(i).stRoad.stPoint.ptX
            y3 = stHassanMM(i).stRoad.stPoint.ptY
            x4 = stHassanMM(i).stRoad.enPoint.ptX
            y4 = stHassanMM(i).stRoad.enPoint.ptY
            '
            x5 = x3 + VectortoUnit(AxistoVector(x3, y3, x4, y4)).X * 100000 * -1
            y5 = y3 + VectortoUnit(AxistoVector(x3, y3, x4, y4)).Y * 100000 * -1
            x6 = x4 + VectortoUnit(AxistoVector(x3, y3, x4, y4)).X * 100000
            y6 = y4 + VectortoUnit(AxistoVector(x3, y3, x4, y4)).Y * 100000
            '始点回転
            If stRoadType(i).EdgTypeSt = RoadEdgeType.OPEN Then
                ' Start end: ray j leaves (x1,y1) toward the road start point, turned by j × 3
                ' degrees, with length 10000. The ray's end point is then used as the second point
                ' of the intersection line.
                vcc = MyCal.DegToRad(dr)
                For j = 0 To JyoNum
                    stRotateL(j).stPoint.ptX = x1
                    stRotateL(j).stPoint.ptY = y1
                    stRotateL(j).enPoint.ptX = x1 + VctRotation(VectortoUnit(AxistoVector(x1, y1, x3, y3)), vcc * j).X * 10000
                    stRotateL(j).enPoint.ptY = y1 + VctRotation(VectortoUnit(AxistoVector(x1, y1, x3, y3)), vcc * j).Y * 10000
                Next j
                ' First pass builds the stHassanLM curve; the two passes after it repeat the same
                ' intersections for L5 and L10 with different offsets.
                For j = 0 To JyoNum
                    x7 = stRotateL(j).enPoint.ptX
                    y7 = stRotateL(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x1, y1, x7, y7, x5, y5, x6, y6) = True Then
                        ' k is reset for each ray because u0 is filled by position from the
                        ' LineIntSec enumeration.
                        k = 0
                        ' Only u0(0) and u0(1) are read from LineIntSec.
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        ' Sample j starts segment j and ends segment j - 1, so neighbouring
                        ' segments share an end point. The last sample only closes segment 24 and
                        ' the first only opens segment 0.
                        If j <> JyoNum Then
                            ' When JdgLineIntSec2 is true, the curve point is the midpoint between
                            ' the origin and the intersection. For example, with origin (0,0) and
                            ' intersection (0,8000), the point is (0,4000).
                            stHassanLM(i).stCarv(j).stPoint.ptX = (u0(0) + x1) / 2
                            stHassanLM(i).stCarv(j).stPoint.ptY = (u0(1) + y1) / 2
                        End If
                        If j <> 0 Then
                            stHassanLM(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x1) / 2
                            stHassanLM(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y1) / 2
                        End If
                    Else
                        ' When JdgLineIntSec2 is false, the point is set 5000 back from the
                        ' intersection toward the origin along the ray. With intersection
                        ' (0,20000) and ray direction (0,1), this gives (0,15000).
                        k = 0
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            stHassanLM(i).stCarv(j).stPoint.ptX = u0(0) - VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanLM(i).stCarv(j).stPoint.ptY = u0(1) - VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanLM(i).stCarv(j - 1).enPoint.ptX = u0(0) - VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanLM(i).stCarv(j - 1).enPoint.ptY = u0(1) - VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                    End If
                Next j
                ' L5 pass: the same intersections, moved 5000 outward along the ray from the LM
                ' position.
                For j = 0 To JyoNum
                    x7 = stRotateL(j).enPoint.ptX
                    y7 = stRotateL(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x1, y1, x7, y7, x5, y5, x6, y6) = True Then
                        k = 0
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Midpoint plus 5000 along the ray: for the midpoint (0,4000) above,
                            ' this gives (0,9000).
                            stHassanL5(i).stCarv(j).stPoint.ptX = (u0(0) + x1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanL5(i).stCarv(j).stPoint.ptY = (u0(1) + y1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanL5(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanL5(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                    Else
                        k = 0
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Otherwise L5 sits on the intersection itself, which is 5000 beyond
                            ' the LM point in this case.
                            stHassanL5(i).stCarv(j).stPoint.ptX = u0(0)
                            stHassanL5(i).stCarv(j).stPoint.ptY = u0(1)
                        End If
                        If j <> 0 Then
                            stHassanL5(i).stCarv(j - 1).enPoint.ptX = u0(0)
                            stHassanL5(i).stCarv(j - 1).enPoint.ptY = u0(1)
                        End If
                    End If
                Next j
                ' L10 pass: the midpoint moved 10000 along the ray, for example (0,14000) from the
                ' midpoint (0,4000).
                For j = 0 To JyoNum
                    x7 = stRotateL(j).enPoint.ptX
                    y7 = stRotateL(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x1, y1, x7, y7, x5, y5, x6, y6) = True Then
                        k = 0
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            stHassanL10(i).stCarv(j).stPoint.ptX = (u0(0) + x1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 10000
                            stHassanL10(i).stCarv(j).stPoint.ptY = (u0(1) + y1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 10000
                        End If
                        If j <> 0 Then
                            stHassanL10(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 10000
                            stHassanL10(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y1) / 2 + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 10000
                        End If
                    Else
                        k = 0
                        For Each vc In MyCal.LineIntSec(x1, y1, x7, y7, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Otherwise L10 is 5000 past the intersection, for example (0,25000)
                            ' from (0,20000), keeping the 5000 spacing between LM, L5 and L10.
                            stHassanL10(i).stCarv(j).stPoint.ptX = u0(0) + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanL10(i).stCarv(j).stPoint.ptY = u0(1) + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanL10(i).stCarv(j - 1).enPoint.ptX = u0(0) + VectortoUnit(AxistoVector(x1, y1, x7, y7)).X * 5000
                            stHassanL10(i).stCarv(j - 1).enPoint.ptY = u0(1) + VectortoUnit(AxistoVector(x1, y1, x7, y7)).Y * 5000
                        End If
                    End If
                Next j
            End If
            '終点回転
            If stRoadType(i).EdgTypeEn = RoadEdgeType.OPEN Then
                ' Finish end: the rays leave (x2,y2) toward the road end point and turn by -3
                ' degrees per step, so this sweep mirrors the start sweep.
                vcc = MyCal.DegToRad(dr)
                For j = 0 To JyoNum
                    stRotateR(j).stPoint.ptX = x2
                    stRotateR(j).stPoint.ptY = y2
                    stRotateR(j).enPoint.ptX = x2 + VctRotation(VectortoUnit(AxistoVector(x2, y2, x4, y4)), vcc * -1 * j).X * 10000
                    stRotateR(j).enPoint.ptY = y2 + VctRotation(VectortoUnit(AxistoVector(x2, y2, x4, y4)), vcc * -1 * j).Y * 10000
                Next j
                For j = 0 To JyoNum
                    ' x3,y3 are reused for the ray end point and overwrite the road start
                    ' coordinates. This is only valid because the start sweep and the extended
                    ' axis (x5..y6) were computed earlier; code added after this point cannot rely
                    ' on x3,y3.
                    x3 = stRotateR(j).enPoint.ptX
                    y3 = stRotateR(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x2, y2, x3, y3, x5, y5, x6, y6) = True Then
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Same midpoint rule as at the start end, measured from (x2,y2).
                            stHassanRM(i).stCarv(j).stPoint.ptX = (u0(0) + x2) / 2
                            stHassanRM(i).stCarv(j).stPoint.ptY = (u0(1) + y2) / 2
                        End If
                        If j <> 0 Then
                            stHassanRM(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x2) / 2
                            stHassanRM(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y2) / 2
                        End If
                    Else
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Otherwise the point is 5000 back from the intersection toward
                            ' (x2,y2).
                            stHassanRM(i).stCarv(j).stPoint.ptX = u0(0) - VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanRM(i).stCarv(j).stPoint.ptY = u0(1) - VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanRM(i).stCarv(j - 1).enPoint.ptX = u0(0) - VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanRM(i).stCarv(j - 1).enPoint.ptY = u0(1) - VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                    End If
                Next j
                For j = 0 To JyoNum
                    x3 = stRotateR(j).enPoint.ptX
                    y3 = stRotateR(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x2, y2, x3, y3, x5, y5, x6, y6) = True Then
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' R5 is the midpoint moved 5000 along the finish-end ray.
                            stHassanR5(i).stCarv(j).stPoint.ptX = (u0(0) + x2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanR5(i).stCarv(j).stPoint.ptY = (u0(1) + y2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanR5(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanR5(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                    Else
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Otherwise R5 lies on the intersection itself.
                            stHassanR5(i).stCarv(j).stPoint.ptX = u0(0)
                            stHassanR5(i).stCarv(j).stPoint.ptY = u0(1)
                        End If
                        If j <> 0 Then
                            stHassanR5(i).stCarv(j - 1).enPoint.ptX = u0(0)
                            stHassanR5(i).stCarv(j - 1).enPoint.ptY = u0(1)
                        End If
                    End If
                Next j
                For j = 0 To JyoNum
                    x3 = stRotateR(j).enPoint.ptX
                    y3 = stRotateR(j).enPoint.ptY
                    If MyCal.JdgLineIntSec2(x2, y2, x3, y3, x5, y5, x6, y6) = True Then
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' R10 is the midpoint moved 10000 along the finish-end ray.
                            stHassanR10(i).stCarv(j).stPoint.ptX = (u0(0) + x2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 10000
                            stHassanR10(i).stCarv(j).stPoint.ptY = (u0(1) + y2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 10000
                        End If
                        If j <> 0 Then
                            stHassanR10(i).stCarv(j - 1).enPoint.ptX = (u0(0) + x2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 10000
                            stHassanR10(i).stCarv(j - 1).enPoint.ptY = (u0(1) + y2) / 2 + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 10000
                        End If
                    Else
                        k = 0
                        For Each vc In MyCal.LineIntSec(x2, y2, x3, y3, x5, y5, x6, y6)
                            u0(k) = vc
                            k += 1
                        Next vc
                        If j <> JyoNum Then
                            ' Otherwise R10 is 5000 beyond the intersection, matching the L10
                            ' rule.
                            stHassanR10(i).stCarv(j).stPoint.ptX = u0(0) + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanR10(i).stCarv(j).stPoint.ptY = u0(1) + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                        If j <> 0 Then
                            stHassanR10(i).stCarv(j - 1).enPoint.ptX = u0(0) + VectortoUnit(AxistoVector(x2, y2, x3, y3)).X * 5000
                            stHassanR10(i).stCarv(j - 1).enPoint.ptY = u0(1) + VectortoUnit(AxistoVector(x2, y2, x3, y3)).Y * 5000
                        End If
                    End If
                Next j
            End If
        Next i
    End Sub
#End Region
End Class
