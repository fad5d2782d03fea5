' Cleans up boundary lines and prepares road geometry, working on arrays shared across ModelWork.
' SiteLineModify reads iLine2 and drops consecutive repeated lines. It then refills iLineMod with
' a closed ring: each line reversed, plus a bridging segment across every gap. RoadWide reads
' iLine, iBorder and stRoadType and copies the TAPER lines into stSumikir. When HeisaFlg is 0 it
' classifies each road end, then builds iNewLine and iBorderCP, gives each road its StRdEg and
' EnRdEg, and renumbers its iBrdNum into iNewLine.
Option Strict Off
Option Explicit On
Imports System.Math

Partial Public Class ModelWork

    '直列を整える
    Public Sub SiteLineModify()

        Dim IX As Integer
        IX = UBound(iLine2)
        ' With fewer than two lines (UBound below 1) the method returns and leaves iLineMod as it
        ' was.
        If IX < 1 Then
            Exit Sub
        End If
        ' iLineMod starts at the input size and can only shrink in the dedup pass, because each
        ' input line is stored at most once.
        ReDim iLineMod(IX)

        Dim kosuu As Integer = 0
        Dim gyou As Integer
        Dim sx, sy, ex, ey As Double
        Dim isx, isy, iex, iey As Double
        Dim jsx, jsy As Double
        Dim cnt, result As Integer

        '最初の線はそのまま入れる
        result = 0
        gyou = 0
        cnt = 0
        sx = iLine2(0).stPoint.ptX
        sy = iLine2(0).stPoint.ptY
        ex = iLine2(IX).stPoint.ptX
        ey = iLine2(IX).stPoint.ptY
        If Abs(sx - ex) < 0.001 And Abs(sy - ey) < 0.001 Then
            isx = iLine2(0).enPoint.ptX
            isy = iLine2(0).enPoint.ptY
            iex = iLine2(IX).enPoint.ptX
            iey = iLine2(IX).enPoint.ptY
            If Abs(isx - iex) < 0.001 And Abs(isy - iey) < 0.001 Then
                result = 1
            End If
        End If
        If result = 0 Then
            iLineMod(0) = iLine2(0)
            kosuu = 1
        End If

        For gyou = 1 To IX
            result = 0
            sx = iLine2(gyou).stPoint.ptX
            sy = iLine2(gyou).stPoint.ptY
            ex = iLine2(gyou - 1).stPoint.ptX
            ey = iLine2(gyou - 1).stPoint.ptY
            ' A line counts as a repeat only when its start and end match the line directly before
            ' it in iLine2, in the same direction, within 0.001. A reversed copy, or a repeat with
            ' another line between, is kept, and so is the last line when no line was kept before
            ' it (line 0 was then dropped as its repeat).
            If Abs(sx - ex) < 0.001 And Abs(sy - ey) < 0.001 Then
                isx = iLine2(gyou).enPoint.ptX
                isy = iLine2(gyou).enPoint.ptY
                iex = iLine2(gyou - 1).enPoint.ptX
                iey = iLine2(gyou - 1).enPoint.ptY
                If Abs(isx - iex) < 0.001 And Abs(isy - iey) < 0.001 Then
                    result = 1
                End If
            End If
            If result = 0 Or (gyou = IX And kosuu = 0) Then
                iLineMod(kosuu) = iLine2(gyou)
                kosuu += 1
            End If
        Next

        ' kosuu is at least 1 here, because the last line is forced in when nothing was kept, so
        ' this trim never empties iLineMod.
        ReDim Preserve iLineMod(kosuu - 1)

        IX = UBound(iLineMod)
        ' Each kept line adds one reversed segment and at most one bridge, so at most 2*(IX+1)
        ' entries are written; the IX*3+1 capacity covers that for IX of 1 or more, e.g. IX=1
        ' needs 4 and has 4.
        Dim jsx2(IX * 3), jsy2(IX * 3), jex2(IX * 3), jey2(IX * 3) As Double

        kosuu = 0
        For cnt = 0 To IX - 1
            isx = iLineMod(cnt).stPoint.ptX
            isy = iLineMod(cnt).stPoint.ptY
            iex = iLineMod(cnt).enPoint.ptX
            iey = iLineMod(cnt).enPoint.ptY
            jsx = iLineMod(cnt + 1).stPoint.ptX
            jsy = iLineMod(cnt + 1).stPoint.ptY

            ' The stored segment is the line reversed: jsx2/jsy2, the new start, take the line's
            ' end, and jex2/jey2 take its start.
            jex2(kosuu) = isx
            jey2(kosuu) = isy
            jsx2(kosuu) = iex
            jsy2(kosuu) = iey
            kosuu = kosuu + 1
            ' Gaps are found by exact inequality, not the 0.001 tolerance used above, so ends off
            ' by any amount get a bridge; the bridge runs from the next line's start back to this
            ' line's end, again reversed.
            If iex <> jsx Or iey <> jsy Then
                jex2(kosuu) = iex
                jey2(kosuu) = iey
                jsx2(kosuu) = jsx
                jsy2(kosuu) = jsy
                kosuu = kosuu + 1
            End If
        Next
        cnt = IX
        isx = iLineMod(IX).stPoint.ptX
        isy = iLineMod(IX).stPoint.ptY
        iex = iLineMod(IX).enPoint.ptX
        iey = iLineMod(IX).enPoint.ptY
        jsx = iLineMod(0).stPoint.ptX
        jsy = iLineMod(0).stPoint.ptY
        jex2(kosuu) = isx
        jey2(kosuu) = isy
        jsx2(kosuu) = iex
        jsy2(kosuu) = iey
        kosuu = kosuu + 1
        If iex <> jsx Or iey <> jsy Then
            jex2(kosuu) = iex
            jey2(kosuu) = iey
            jsx2(kosuu) = jsx
            jsy2(kosuu) = jsy
            kosuu = kosuu + 1
        End If

        ' Trims the four arrays to the entries written, so the rebuild below sizes iLineMod to the
        ' ring.
        ReDim Preserve jsx2(kosuu - 1)
        ReDim Preserve jsy2(kosuu - 1)
        ReDim Preserve jex2(kosuu - 1)
        ReDim Preserve jey2(kosuu - 1)

        IX = UBound(jsx2)
        ' ReDim without Preserve discards the deduplicated lines; only the point fields set below
        ' are filled, and any other members of each element stay at their defaults.
        ReDim iLineMod(IX)

        For cnt = 0 To IX
            iLineMod(cnt).stPoint.ptX = jsx2(cnt)
            iLineMod(cnt).stPoint.ptY = jsy2(cnt)
            iLineMod(cnt).enPoint.ptX = jex2(cnt)
            iLineMod(cnt).enPoint.ptY = jey2(cnt)
        Next cnt

    End Sub

    Public Sub RoadWide()

        Dim gyou As Integer
        Dim kmKosuu As Integer

        Dim cntTyoku, cntHeikou As Integer
        Dim StX, StY, EnX, EnY As Double
        Dim RdStX, RdStY, RdEnX, RdEnY As Double
        Dim StXS, StYS, EnXS, EnYS As Double
        Dim HnStX, HnStY, HnEnX, HnEnY As Double
        Dim TmPntX, TmPntY As Double

        Dim stFlg, enFlg As Integer

        Dim TateX, TateY, YokoX, YokoY As Double

        Dim OX, OY, XDst, YDst As Double

        Dim RdEdgX, RdEdgY As Double

        Dim LstXY(3) As Double
        Dim LstIntSec(3) As Double

        Dim cnt1, cnt2, cntX As Integer
        Dim cntLst As Integer

        gyou = UBound(stRoadType)
        ' iBrdMem keeps each road's original index into iLine, because the rebuild loop below
        ' rewrites stRoadType(...).iBrdNum to an iNewLine index while it still matches roads
        ' against iLine positions.
        Dim iBrdMem(gyou) As Integer

        For cntHeikou = 0 To gyou
            iBrdMem(cntHeikou) = stRoadType(cntHeikou).iBrdNum
        Next cntHeikou

        gyou = UBound(iLine)
        ' iNewLine and iBorderCP get room for three entries per input line; at the end only
        ' iNewLine is trimmed, so iBorderCP keeps this length.
        ReDim iNewLine(gyou * 3)
        ReDim iBorderCP(gyou * 3)
        ReDim stSumikir(gyou)

        kmKosuu = 0
        ' Copies the endpoints of every TAPER line into stSumikir in input order.
        For cntTyoku = 0 To gyou
            If iBorder(cntTyoku) = BorderType.TAPER Then
                stSumikir(kmKosuu).stPoint.ptX = iLine(cntTyoku).stPoint.ptX
                stSumikir(kmKosuu).stPoint.ptY = iLine(cntTyoku).stPoint.ptY
                stSumikir(kmKosuu).enPoint.ptX = iLine(cntTyoku).enPoint.ptX
                stSumikir(kmKosuu).enPoint.ptY = iLine(cntTyoku).enPoint.ptY
                kmKosuu += 1
            End If
        Next cntTyoku

        ' With no TAPER lines kmKosuu is 0, and stSumikir becomes a zero-length array.
        ReDim Preserve stSumikir(kmKosuu - 1)

        ' End kinds are computed only when HeisaFlg is 0; otherwise EdgTypeSt and EdgTypeEn keep
        ' the values they held before.
        If HeisaFlg = 0 Then

            For cntTyoku = 0 To UBound(stRoadType)
                TmPntY = 0.0#
                TmPntX = 0.0#

                StX = stRoadType(cntTyoku).StPoint.ptX
                StY = stRoadType(cntTyoku).StPoint.ptY
                EnX = stRoadType(cntTyoku).EnPoint.ptX
                EnY = stRoadType(cntTyoku).EnPoint.ptY

                ' StXS/StYS push the start outward by 100000 times the AxisToUnitC result for the
                ' end-to-start pair, and EnXS/EnYS push the end by that for start-to-end; these
                ' far points act as stretched ends in the tests below.
                StXS = StX + MyCal.AxisToUnitC(EnX, EnY, StX, StY).amtX * 100000.0
                StYS = StY + MyCal.AxisToUnitC(EnX, EnY, StX, StY).amtY * 100000.0
                EnXS = EnX + MyCal.AxisToUnitC(StX, StY, EnX, EnY).amtX * 100000.0
                EnYS = EnY + MyCal.AxisToUnitC(StX, StY, EnX, EnY).amtY * 100000.0

                ' RdSt/RdEn are the ends of the iLine line this road refers to through iBrdNum.
                RdStX = iLine(stRoadType(cntTyoku).iBrdNum).stPoint.ptX
                RdStY = iLine(stRoadType(cntTyoku).iBrdNum).stPoint.ptY
                RdEnX = iLine(stRoadType(cntTyoku).iBrdNum).enPoint.ptX
                RdEnY = iLine(stRoadType(cntTyoku).iBrdNum).enPoint.ptY

                ' HnSt and HnEn are the NormalPntToSegLineC results for the road's start and end
                ' against that line. TmPntY is the distance from the line's start to HnSt, and
                ' TmPntX is the distance from its end to HnEn.
                HnStX = MyCal.NormalPntToSegLineC(StX, StY, RdStX, RdStY, RdEnX, RdEnY).ptX
                HnStY = MyCal.NormalPntToSegLineC(StX, StY, RdStX, RdStY, RdEnX, RdEnY).ptY
                HnEnX = MyCal.NormalPntToSegLineC(EnX, EnY, RdStX, RdStY, RdEnX, RdEnY).ptX
                HnEnY = MyCal.NormalPntToSegLineC(EnX, EnY, RdStX, RdStY, RdEnX, RdEnY).ptY

                TmPntY = Sqrt((RdStX - HnStX) ^ 2 + (RdStY - HnStY) ^ 2)
                TmPntX = Sqrt((RdEnX - HnEnX) ^ 2 + (RdEnY - HnEnY) ^ 2)

                ' Kinds: OPEN free end, CLOSE near the boundary line or near another road, CONECT
                ' shares an end with another centre line within 1, FUKURO lies on another centre
                ' line or on any line of iLine. Later checks override earlier ones.
                stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.OPEN
                stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.OPEN

                stFlg = 0
                enFlg = 0

                ' A lone road has no other road to meet, so an end becomes CLOSE only when its
                ' point lies on the line or lies within 300 of the matching line end. stFlg/enFlg
                ' record whether the end lies on any line of iLine.
                If UBound(stRoadType) = 0 Then '1本の場合
                    '始点判定
                    If MyCal.JdgLineSegPoint(HnStX, HnStY, RdStX, RdStY, RdEnX, RdEnY) Or TmPntY < 300.0# Then
                        stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.CLOSE
                    End If
                    For cntHeikou = 0 To gyou
                        RdEdgX = iLine(cntHeikou).stPoint.ptX
                        RdEdgY = iLine(cntHeikou).stPoint.ptY
                        OX = iLine(cntHeikou).enPoint.ptX
                        OY = iLine(cntHeikou).enPoint.ptY
                        If MyCal.JdgLineSegPoint(StX, StY, RdEdgX, RdEdgY, OX, OY) Then
                            stFlg = 1
                            Exit For
                        End If
                    Next cntHeikou

                    '終点判定
                    If MyCal.JdgLineSegPoint(HnEnX, HnEnY, RdStX, RdStY, RdEnX, RdEnY) Or TmPntX < 300.0# Then
                        stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.CLOSE
                    End If
                    For cntHeikou = 0 To gyou
                        RdEdgX = iLine(cntHeikou).stPoint.ptX
                        RdEdgY = iLine(cntHeikou).stPoint.ptY
                        OX = iLine(cntHeikou).enPoint.ptX
                        OY = iLine(cntHeikou).enPoint.ptY
                        If MyCal.JdgLineSegPoint(EnX, EnY, RdEdgX, RdEdgY, OX, OY) Then
                            enFlg = 1
                            Exit For
                        End If
                    Next cntHeikou

                Else
                    '始点判定
                    For cnt1 = 0 To UBound(stRoadType)
                        ' Each other road is tried in turn and may overwrite EdgTypeSt, so the
                        ' kind left is the one set by the last road whose branch fires; no branch
                        ' resets it to OPEN.
                        If cnt1 <> cntTyoku Then
                            TateX = stRoadType(cnt1).StPoint.ptX
                            TateY = stRoadType(cnt1).StPoint.ptY
                            YokoX = stRoadType(cnt1).EnPoint.ptX
                            YokoY = stRoadType(cnt1).EnPoint.ptY

                            ' Branch order matters: a start shared within 1 in both x and y gives
                            ' CONECT ahead of the CLOSE cases. Example: start (100,200) and other
                            ' end (100.5,199.4) differ by 0.5 and 0.6, so CONECT.
                            If (Abs(StX - TateX) < 1.0# And Abs(StY - TateY) < 1.0#) Or (Abs(StX - YokoX) < 1.0# And Abs(StY - YokoY) < 1.0#) Then
                                stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.CONECT '中心線が交差している場合

                            ElseIf MyCal.JdgLineIntSec(StX, StY, EnX, EnY, TateX, TateY, YokoX, YokoY) = False And MyCal.JdgLineIntSec(StXS, StYS, EnX, EnY, TateX, TateY, YokoX, YokoY) Then
                                stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.CLOSE

                            ElseIf MyCal.JdgLineSegPoint(HnStX, HnStY, RdStX, RdStY, RdEnX, RdEnY) Or TmPntY < 300.0# Then
                                stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.CLOSE

                            ElseIf MyCal.JdgLineIntSec(StX, StY, EnX, EnY, TateX, TateY, YokoX, YokoY) = False And Abs(MyCal.LineSegDst(YokoX, YokoY, EnX, EnY, StXS, StYS)) < 500.0# Then
                                XDst = MyCal.NormalPntToSegLineC(YokoX, YokoY, EnX, EnY, StXS, StYS).ptX
                                YDst = MyCal.NormalPntToSegLineC(YokoX, YokoY, EnX, EnY, StXS, StYS).ptY
                                If MyCal.JdgLineSegPoint(XDst, YDst, (StX + EnX) / 2.0#, (StY + EnY) / 2.0#, StXS, StYS) Then
                                    stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.CLOSE
                                End If

                            End If
                            ' stFlg marks that the road's start lies on some line of iLine; only
                            ' the first hit matters, so the scan stops there.
                            For cntHeikou = 0 To gyou
                                RdEdgX = iLine(cntHeikou).stPoint.ptX
                                RdEdgY = iLine(cntHeikou).stPoint.ptY
                                OX = iLine(cntHeikou).enPoint.ptX
                                OY = iLine(cntHeikou).enPoint.ptY
                                If MyCal.JdgLineSegPoint(StX, StY, RdEdgX, RdEdgY, OX, OY) Then
                                    stFlg = 1
                                    Exit For
                                End If
                            Next cntHeikou
                        End If
                    Next cnt1

                    '終点判定
                    For cnt1 = 0 To UBound(stRoadType)
                        If cnt1 <> cntTyoku Then
                            TateX = stRoadType(cnt1).StPoint.ptX
                            TateY = stRoadType(cnt1).StPoint.ptY
                            YokoX = stRoadType(cnt1).EnPoint.ptX
                            YokoY = stRoadType(cnt1).EnPoint.ptY

                            ' Mirrors the start test for the end, using EnXS/EnYS; here the
                            ' distance branch uses the other road's start (Tate), where the start
                            ' test used its end (Yoko).
                            If (Abs(EnX - TateX) < 1.0# And Abs(EnY - TateY) < 1.0#) _
                            Or (Abs(EnX - YokoX) < 1.0# And Abs(EnY - YokoY) < 1.0#) Then
                                stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.CONECT  '中心線が交差している場合

                            ElseIf MyCal.JdgLineIntSec(StX, StY, EnX, EnY, TateX, TateY, YokoX, YokoY) = False And MyCal.JdgLineIntSec(EnXS, EnYS, StX, StY, TateX, TateY, YokoX, YokoY) Then
                                stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.CLOSE

                            ElseIf MyCal.JdgLineSegPoint(HnEnX, HnEnY, RdStX, RdStY, RdEnX, RdEnY) Or TmPntX < 300.0# Then
                                stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.CLOSE

                            ElseIf MyCal.JdgLineIntSec(StX, StY, EnX, EnY, TateX, TateY, YokoX, YokoY) = False And Abs(MyCal.LineSegDst(TateX, TateY, StX, StY, EnXS, EnYS)) < 500.0# Then
                                XDst = MyCal.NormalPntToSegLineC(TateX, TateY, StX, StY, EnXS, EnYS).ptX
                                YDst = MyCal.NormalPntToSegLineC(TateX, TateY, StX, StY, EnXS, EnYS).ptY
                                If MyCal.JdgLineSegPoint(XDst, YDst, (StX + EnX) / 2.0#, (StY + EnY) / 2.0#, EnXS, EnYS) Then
                                    stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.CLOSE
                                End If

                            End If
                            For cntHeikou = 0 To gyou
                                RdEdgX = iLine(cntHeikou).stPoint.ptX
                                RdEdgY = iLine(cntHeikou).stPoint.ptY
                                OX = iLine(cntHeikou).enPoint.ptX
                                OY = iLine(cntHeikou).enPoint.ptY
                                If MyCal.JdgLineSegPoint(EnX, EnY, RdEdgX, RdEdgY, OX, OY) Then
                                    enFlg = 1
                                    Exit For
                                End If
                            Next cntHeikou
                        End If
                    Next cnt1

                End If

                ' cnt1 becomes 1 when either end of another road lies on this road's segment
                ' without coinciding, within 1, with this road's start or end; such a touch turns
                ' both ends FUKURO.
                cnt1 = 0
                cnt2 = 0

                'stRoadTypeの場合の端点判定
                For cntX = 0 To UBound(stRoadType)
                    If cntTyoku <> cntX Then
                        TateX = stRoadType(cntX).StPoint.ptX
                        TateY = stRoadType(cntX).StPoint.ptY
                        YokoX = stRoadType(cntX).EnPoint.ptX
                        YokoY = stRoadType(cntX).EnPoint.ptY

                        ' The empty Then branch skips the on-segment test when the other road's
                        ' start coincides with one of this road's ends, so a shared endpoint is
                        ' not counted as lying on the road.
                        If (Abs(StX - TateX) < 1.0# And Abs(StY - TateY) < 1.0#) Or (Abs(EnX - TateX) < 1.0# And Abs(EnY - TateY) < 1.0#) Then
                        Else
                            If MyCal.JdgLineSegPoint(TateX, TateY, StX, StY, EnX, EnY) Then
                                cnt1 = 1
                            End If
                        End If

                        If (Abs(StX - YokoX) < 1.0# And Abs(StY - YokoY) < 1.0#) Or (Abs(EnX - YokoX) < 1.0# And Abs(EnY - YokoY) < 1.0#) Then
                        Else
                            If MyCal.JdgLineSegPoint(YokoX, YokoY, StX, StY, EnX, EnY) Then
                                cnt1 = 1
                            End If
                        End If
                    End If
                Next cntX

                ' FUKURO is assigned last, so it overrides OPEN, CLOSE and CONECT; the iLine flags
                ' below then set FUKURO for each end separately.
                If cnt1 = 1 Or cnt2 = 1 Then
                    stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.FUKURO
                    stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.FUKURO
                End If

                'iLineの場合の端点判定
                If stFlg = 1 Then
                    stRoadType(cntTyoku).EdgTypeSt = RoadEdgeType.FUKURO
                End If
                If enFlg = 1 Then
                    stRoadType(cntTyoku).EdgTypeEn = RoadEdgeType.FUKURO
                End If

            Next cntTyoku

        End If

        'メモリの付け直し
        cntHeikou = 0
        ' PROPER and TAPER lines are copied once with their type. A line of any other type is
        ' copied once for each road whose original index equals it, and left out of iNewLine when
        ' no road has that index.
        For cntTyoku = 0 To gyou
            If iBorder(cntTyoku) = BorderType.PROPER Then
                iNewLine(cntHeikou) = iLine(cntTyoku)
                iBorderCP(cntHeikou) = BorderType.PROPER
                cntHeikou = cntHeikou + 1
            ElseIf iBorder(cntTyoku) = BorderType.TAPER Then
                iNewLine(cntHeikou) = iLine(cntTyoku)
                iBorderCP(cntHeikou) = BorderType.TAPER
                cntHeikou = cntHeikou + 1

            Else
                kmKosuu = 0
                For cntX = 0 To UBound(stRoadType)
                    If cntTyoku = iBrdMem(cntX) Then
                        ' Here StX..EnY hold the iLine line's ends and RdSt..RdEn hold the road's
                        ' ends, the reverse of their use in the classification above.
                        StX = iLine(cntTyoku).stPoint.ptX
                        StY = iLine(cntTyoku).stPoint.ptY
                        EnX = iLine(cntTyoku).enPoint.ptX
                        EnY = iLine(cntTyoku).enPoint.ptY
                        RdStX = stRoadType(cntX).StPoint.ptX
                        RdStY = stRoadType(cntX).StPoint.ptY
                        RdEnX = stRoadType(cntX).EnPoint.ptX
                        RdEnY = stRoadType(cntX).EnPoint.ptY
                        '直接入る線
                        cntLst = 0
                        ' LstXY takes the values NormalPntToSegLine returns for the line's start
                        ' against the road; only the first two are read, as x and y.
                        For Each LstVal As Double In MyCal.NormalPntToSegLine(StX, StY, RdStX, RdStY, RdEnX, RdEnY)
                            LstXY(cntLst) = LstVal
                            cntLst += 1
                        Next
                        ' When that point lies on the road segment, StRdEg runs from the line's
                        ' start to it.
                        If MyCal.JdgLineSegPoint(LstXY(0), LstXY(1), RdStX, RdStY, RdEnX, RdEnY) Then
                            stRoadType(cntX).StRdEg.stPoint.ptX = StX
                            stRoadType(cntX).StRdEg.stPoint.ptY = StY
                            stRoadType(cntX).StRdEg.enPoint.ptX = LstXY(0)
                            stRoadType(cntX).StRdEg.enPoint.ptY = LstXY(1)
                        Else
                            ' Otherwise a long line is laid through the road's start in both
                            ' directions, along AxisToUnitC of the line start and that point,
                            ' times 100000. Where it crosses the iLine line, StRdEg runs from the
                            ' crossing to the road's start; where it does not, StRdEg falls back
                            ' to line start to point.
                            StXS = RdStX + MyCal.AxisToUnitC(StX, StY, LstXY(0), LstXY(1)).amtX * 100000.0
                            StYS = RdStY + MyCal.AxisToUnitC(StX, StY, LstXY(0), LstXY(1)).amtY * 100000.0
                            EnXS = RdStX + MyCal.AxisToUnitC(LstXY(0), LstXY(1), StX, StY).amtX * 100000.0
                            EnYS = RdStY + MyCal.AxisToUnitC(LstXY(0), LstXY(1), StX, StY).amtY * 100000.0
                            If MyCal.JdgLineIntSec2(StXS, StYS, EnXS, EnYS, StX, StY, EnX, EnY) Then
                                cntLst = 0
                                For Each LstVal As Double In MyCal.LineIntSec(StXS, StYS, EnXS, EnYS, StX, StY, EnX, EnY)
                                    LstIntSec(cntLst) = LstVal
                                    cntLst += 1
                                Next
                                stRoadType(cntX).StRdEg.stPoint.ptX = LstIntSec(0)
                                stRoadType(cntX).StRdEg.stPoint.ptY = LstIntSec(1)
                                stRoadType(cntX).StRdEg.enPoint.ptX = RdStX
                                stRoadType(cntX).StRdEg.enPoint.ptY = RdStY
                            Else
                                stRoadType(cntX).StRdEg.stPoint.ptX = StX
                                stRoadType(cntX).StRdEg.stPoint.ptY = StY
                                stRoadType(cntX).StRdEg.enPoint.ptX = LstXY(0)
                                stRoadType(cntX).StRdEg.enPoint.ptY = LstXY(1)
                            End If
                        End If

                        '間接に入る線
                        cntLst = 0
                        For Each LstVal As Double In MyCal.NormalPntToSegLine(EnX, EnY, RdStX, RdStY, RdEnX, RdEnY)
                            LstXY(cntLst) = LstVal
                            cntLst += 1
                        Next
                        ' The same construction for the line's end against the road gives EnRdEg,
                        ' with the long line laid through the road's end.
                        If MyCal.JdgLineSegPoint(LstXY(0), LstXY(1), RdStX, RdStY, RdEnX, RdEnY) Then
                            stRoadType(cntX).EnRdEg.stPoint.ptX = EnX
                            stRoadType(cntX).EnRdEg.stPoint.ptY = EnY
                            stRoadType(cntX).EnRdEg.enPoint.ptX = LstXY(0)
                            stRoadType(cntX).EnRdEg.enPoint.ptY = LstXY(1)
                        Else
                            StXS = RdEnX + MyCal.AxisToUnitC(EnX, EnY, LstXY(0), LstXY(1)).amtX * 100000.0
                            StYS = RdEnY + MyCal.AxisToUnitC(EnX, EnY, LstXY(0), LstXY(1)).amtY * 100000.0
                            EnXS = RdEnX + MyCal.AxisToUnitC(LstXY(0), LstXY(1), EnX, EnY).amtX * 100000.0
                            EnYS = RdEnY + MyCal.AxisToUnitC(LstXY(0), LstXY(1), EnX, EnY).amtY * 100000.0
                            If MyCal.JdgLineIntSec2(StXS, StYS, EnXS, EnYS, StX, StY, EnX, EnY) Then
                                cntLst = 0
                                For Each LstVal As Double In MyCal.LineIntSec(StXS, StYS, EnXS, EnYS, StX, StY, EnX, EnY)
                                    LstIntSec(cntLst) = LstVal
                                    cntLst += 1
                                Next
                                stRoadType(cntX).EnRdEg.stPoint.ptX = LstIntSec(0)
                                stRoadType(cntX).EnRdEg.stPoint.ptY = LstIntSec(1)
                                stRoadType(cntX).EnRdEg.enPoint.ptX = RdEnX
                                stRoadType(cntX).EnRdEg.enPoint.ptY = RdEnY
                            Else
                                stRoadType(cntX).EnRdEg.stPoint.ptX = EnX
                                stRoadType(cntX).EnRdEg.stPoint.ptY = EnY
                                stRoadType(cntX).EnRdEg.enPoint.ptX = LstXY(0)
                                stRoadType(cntX).EnRdEg.enPoint.ptY = LstXY(1)
                            End If
                        End If

                        ' The road now points at its own copy in iNewLine. The first road on an
                        ' iLine line marks its copy ROAD, and each further road on the same line
                        ' marks its copy with the code 5.
                        stRoadType(cntX).iBrdNum = cntHeikou
                        If kmKosuu = 0 Then
                            iNewLine(cntHeikou) = iLine(cntTyoku)
                            iBorderCP(cntHeikou) = BorderType.ROAD
                        Else
                            iNewLine(cntHeikou) = iLine(cntTyoku)
                            iBorderCP(cntHeikou) = 5
                        End If
                        kmKosuu += 1
                        cntHeikou = cntHeikou + 1
                    End If
                Next cntX
            End If
        Next cntTyoku

        ' Trims iNewLine to the entries written; iBorderCP is left at its full length.
        ReDim Preserve iNewLine(cntHeikou - 1)

    End Sub

End Class
