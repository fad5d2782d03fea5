' Builds offset outlines at distances 3000 and 5000 inside a site boundary, picks the boundary
' start rotation that gives them the most area, and clips them to a modified site shape. The
' boundary lines in stLineC2 are first cut wherever a line crosses a later non-adjacent one. Each
' even-index rotation of that result is offset with VecParaMoveRight, trimmed at corners, and
' merged where offset lines or corner curves (ArcIntSec, ArcSegIntSec) meet; the result is closed
' into an outline whose area AreaCal measures. The winner is written to stLineE, stLineE3 and
' stLineE5, with a warning when no 3000 result survives, and after SiteLineModify the lines are
' clipped against iLineMod into stLineER3/stLineER5, with stEdgBrdr3/5 flags telling which ends
' stayed inside. Every point-in-polygon and ChckLine test uses whatever was last loaded into
' MyCal's BoundX1..BoundY2 after Calculation2D.LineBoundary, so each load must come before the
' tests meant for it.
Imports System.Math
Imports ClassLibraryThings

Partial Public Class ModelWork
    ''' <summary>
    ''' Takes no arguments and returns nothing. It reads stLineC2 and writes stLineE, stLineE3,
    ''' stLineE5, stLineER3, stLineER5, stEdgBrdr3, stEdgBrdr5, stPoly and MyCal's boundary arrays,
    ''' so stLineC2 must be filled before it is called. iLineMod is read only after SiteLineModify
    ''' has run near the end.
    ''' </summary>
    Sub Ensyousen()
        ' d, e and f are reused for many jobs. They count fills of Cross, hold the offset of a
        ' crossed line or the last line a merge reached, and index output arrays. e in particular
        ' marks the last offset line absorbed by a merge and is -1 when none has been.
        Dim d, e, f As Integer '汎用
        Dim stPntX, stPntY, enPntX, enPntY As Double '敷地境界検討線の始点・終点
        Dim stPntX2, stPntY2, enPntX2, enPntY2 As Double '延焼検討線の始点・終点
        Dim stPntXl, stPntYl As Double
        ' Cross receives the values that each MyCal intersection or offset call yields, read as
        ' two points: indices 0-1 and 2-3. Every fill loop resets its counter to zero first, and
        ' the four slots are all the room these calls have.
        Dim Cross(3) As Double, CrsPntX, CrsPntY, CrsPntXl, CrsPntYl As Double
        Dim st, en, st2, en2, usAngl, usAngl2 As Double '角度
        Dim o As Object '計算結果代入用
        Dim ix, ix2, ix3 As Integer 'カウンタ
        Dim cnt As Integer 'カウンタ
        ' chng_Lngth is the offset distance and also the curve radius in the merge tests. It is
        ' set to 3000 for the first outline and 5000 for the second, anew on every rotation.
        Dim chng_Lngth As Single '移動量
        Dim dd1, dd2 As Integer 'カウンタ
        ' prvE and skpCnt carry merge progress from one source line to the next in the main merge
        ' loop. skpCnt shortens the next search window by the lines already absorbed.
        Dim prvE, skpCnt As Integer
        Dim ln1, ln2 As Integer
        ' rtio counts the crossings found for the current boundary line in the cutting loop.
        ' rtioLngth is the extent below which an axis counts as flat in the crossing-ratio tests.
        Dim rtio As Integer, rtioLngth As Double '割合距離
        ' srch and srch5 become 1 when the 3000 or 5000 outline fails a check. markCross records
        ' which merge case (1 to 4) fired for the current candidate, with 0 meaning none.
        Dim srch, srch5, markCross As Integer '調査済み、交点あり

        '延焼検討探索
        Dim PntX3, PntY3, PntX4, PntY4 As Double '延焼検討線の始点・終点
        Dim etgBrdrArea3 As Double '周延焼検討線及び敷地境界により囲まれる領域
        Dim etgBrdrArea5 As Double
        ' Best summed area so far. Starting it at 1.0 means a rotation must give more than 1
        ' square unit of combined area to be kept at all.
        Dim etgBrdrMaxArea5 As Double = 1.0

        ' ln2 starts as the upper index of the boundary lines and is then reused as the upper
        ' index of whichever array is being walked, so it is reassigned before almost every loop.
        ln2 = UBound(stLineC2)
        ' These hold the lines of the best rotation so far. They stay Nothing until some
        ' rotation's area sum beats etgBrdrMaxArea5, and the end of the method tests them for
        ' Nothing to choose its warnings.
        Dim stLineEM(), stLineEM3(), stLineEM5() As Line
        Dim stLineE2(), stLineE4(), stLineET3(), stLineET5() As Line
        ' stLineC3 gets 3*ln2+2 entries filled from stLineC2 in three passes, so the cutting scan,
        ' which reads up to index cnt+ln2-1, can run past the last boundary line and read earlier
        ' lines again. Its entries are edited in place, leaving stLineC2 unchanged. stLineC4
        ' collects at most ln2+1 cut lines.
        Dim stLineC3(ln2 * 3 + 1), stLineC4(ln2) As Line

        '候補点探索用に複製する
        For ix = 0 To ln2
            ' The first pass copies each boundary line to the same index.
            stLineC3(ix).stPoint.ptX = stLineC2(ix).stPoint.ptX
            stLineC3(ix).stPoint.ptY = stLineC2(ix).stPoint.ptY
            stLineC3(ix).enPoint.ptX = stLineC2(ix).enPoint.ptX
            stLineC3(ix).enPoint.ptY = stLineC2(ix).enPoint.ptY
        Next
        For ix = ln2 + 1 To ln2 * 2
            ' The second and third passes append further copies after index ln2; each target index
            ' reads its source at ln2+1 or 2*ln2+1 places earlier.
            stLineC3(ix).stPoint.ptX = stLineC2(ix - ln2 - 1).stPoint.ptX
            stLineC3(ix).stPoint.ptY = stLineC2(ix - ln2 - 1).stPoint.ptY
            stLineC3(ix).enPoint.ptX = stLineC2(ix - ln2 - 1).enPoint.ptX
            stLineC3(ix).enPoint.ptY = stLineC2(ix - ln2 - 1).enPoint.ptY
        Next
        For ix = ln2 * 2 + 1 To ln2 * 3 + 1
            stLineC3(ix).stPoint.ptX = stLineC2(ix - ln2 * 2 - 1).stPoint.ptX
            stLineC3(ix).stPoint.ptY = stLineC2(ix - ln2 * 2 - 1).stPoint.ptY
            stLineC3(ix).enPoint.ptX = stLineC2(ix - ln2 * 2 - 1).enPoint.ptX
            stLineC3(ix).enPoint.ptY = stLineC2(ix - ln2 * 2 - 1).enPoint.ptY
        Next

        '敷地境界線のうち交点を検索する(境界点の線ごとに)

        cnt = 0
        ' Cut loop. For line cnt, the nearest crossing with a later non-adjacent line ends this
        ' line, the crossed line is restarted at the crossing, and the scan jumps to it, dropping
        ' the lines in between. Without a crossing the step is 1 and the line is kept whole. ix
        ' counts the lines written to stLineC4, and ix2 adds up every step so the window shrinks
        ' as the chain advances.
        ix = 0
        ix2 = 0

        Do While ix <= ln2 And cnt <= ln2

            d = 0

            stPntX = stLineC3(cnt).stPoint.ptX
            stPntY = stLineC3(cnt).stPoint.ptY
            enPntX = stLineC3(cnt).enPoint.ptX
            enPntY = stLineC3(cnt).enPoint.ptY
            ' The whole line is copied first; only its end point changes if a crossing is found.
            stLineC4(ix) = stLineC3(cnt)

            rtio = 0
            ' d is the step to the next line: 1 by default, or the offset from cnt to the crossed
            ' line.
            d = 1

            For ix3 = cnt + 2 To cnt + ln2 - 1 - ix2
                PntX3 = stLineC3(ix3).stPoint.ptX
                PntY3 = stLineC3(ix3).stPoint.ptY
                PntX4 = stLineC3(ix3).enPoint.ptX
                PntY4 = stLineC3(ix3).enPoint.ptY
                f = 0
                ' Only pairs that JdgLineIntSec accepts reach LineIntSec, whose first two values
                ' are read as the crossing point.
                If MyCal.JdgLineIntSec(stPntX, stPntY, enPntX, enPntY, PntX3, PntY3, PntX4, PntY4) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, PntX3, PntY3, PntX4, PntY4)
                        Cross(f) = CDbl(o)
                        f = f + 1
                    Next
                    '2つ交点がある場合、最近点を検索する
                    rtio = rtio + 1
                    ' The first crossing is taken as it is; later ones replace it only when they
                    ' are closer to the start of line cnt, compared by squared distance. Example:
                    ' start (0,0), kept crossing (3,0), new crossing (1,0): 1 < 9, so (1,0) wins
                    ' and d becomes the new line's offset.
                    If rtio = 1 Then
                        CrsPntX = Cross(0)
                        CrsPntY = Cross(1)
                        d = ix3 - cnt
                    Else
                        If (stPntX - Cross(0)) ^ 2 + ((stPntY - Cross(1)) ^ 2) < (stPntX - CrsPntX) ^ 2 + _
                        ((stPntY - CrsPntY) ^ 2) Then
                            CrsPntX = Cross(0)
                            CrsPntY = Cross(1)
                            '最初の交点と線分の順番を変更する
                            d = ix3 - cnt
                        End If
                    End If

                End If

            Next

            ' With a crossing, line cnt ends at it and the crossed line (the copy at index cnt+d)
            ' now starts there, so the next output line begins exactly where this one stops.
            If rtio > 0 Then
                stLineC4(ix).enPoint.ptX = CrsPntX
                stLineC4(ix).enPoint.ptY = CrsPntY
                stLineC3(d + cnt).stPoint.ptX = CrsPntX
                stLineC3(d + cnt).stPoint.ptY = CrsPntY
            End If

            ' cnt jumps by d, so the lines strictly between cnt and the crossed line never reach
            ' stLineC4. ix2 grows by the same step, which narrows later windows.
            ix = ix + 1
            cnt = cnt + d
            ix2 = ix2 + d

        Loop

        ' Drops the unused slots. ix is the count of cut lines and is at least 1, because the loop
        ' body runs at least once whenever ln2 is 0 or more.
        ReDim Preserve stLineC4(0 To ix - 1)

        ln2 = UBound(stLineC4)
        ' stLineE is sized to the cut-line count and refilled for each rotation below. It keeps
        ' this size, since every rotation writes all ln2+1 slots.
        ReDim stLineE(ln2)

        '最大面積の延焼検討線を探索する

        If ln2 > 2 Then
            '境界点の最大数
            ln1 = CInt(ln2 / 2)
        Else
            ' With ln2 of 2 or less only rotation 0 runs. Otherwise ln1 = CInt(ln2 / 2), which
            ' rounds halves to even: ln2 = 5 gives 2, ln2 = 7 gives 4, and ln2 = 6 gives 3.
            ln1 = 0
        End If

        '境界点を2つずつずらして線分を作成

        For ix3 = 0 To ln1
            ln2 = UBound(stLineC4)
            ix = ix3 * 2
            f = 0
            For cnt = 0 To ln2
                If cnt + ix <= ln2 Then
                    stLineE(f).stPoint.ptX = stLineC4(cnt + ix).stPoint.ptX
                    stLineE(f).stPoint.ptY = stLineC4(cnt + ix).stPoint.ptY
                    stLineE(f).enPoint.ptX = stLineC4(cnt + ix).enPoint.ptX
                    stLineE(f).enPoint.ptY = stLineC4(cnt + ix).enPoint.ptY
                    f = f + 1
                Else
                    stLineE(f).stPoint.ptX = stLineC4(cnt - ln2 + ix - 1).stPoint.ptX
                    stLineE(f).stPoint.ptY = stLineC4(cnt - ln2 + ix - 1).stPoint.ptY
                    stLineE(f).enPoint.ptX = stLineC4(cnt - ln2 + ix - 1).enPoint.ptX
                    stLineE(f).enPoint.ptY = stLineC4(cnt - ln2 + ix - 1).enPoint.ptY
                    f = f + 1
                End If
            Next

            ReDim Preserve stLineE(0 To f - 1)

            ln2 = UBound(stLineE)
            ' LineBoundary is called with the upper index before BoundX1..BoundY2 are filled. The
            ' rotated boundary loaded here stays in MyCal through the later inside test on the
            ' merged 3000 lines, since JdgPntInPoly takes only a point and nothing reloads the
            ' bounds before then.
            Calculation2D.LineBoundary(ln2)
            For cnt = 0 To ln2
                MyCal.BoundX1(cnt) = stLineE(cnt).stPoint.ptX
                MyCal.BoundY1(cnt) = stLineE(cnt).stPoint.ptY
                MyCal.BoundX2(cnt) = stLineE(cnt).enPoint.ptX
                MyCal.BoundY2(cnt) = stLineE(cnt).enPoint.ptY
            Next

            ' stLineE2 holds two back-to-back copies of the rotated boundary, so the merge loop
            ' can read corner dd1 up to index 2*ln2 without wrapping by hand.
            ReDim stLineE2(ln2 * 2 + 1)

            For cnt = 0 To ln2
                stLineE2(cnt).stPoint.ptX = stLineE(cnt).stPoint.ptX
                stLineE2(cnt).stPoint.ptY = stLineE(cnt).stPoint.ptY
                stLineE2(cnt).enPoint.ptX = stLineE(cnt).enPoint.ptX
                stLineE2(cnt).enPoint.ptY = stLineE(cnt).enPoint.ptY
            Next

            For cnt = ln2 + 1 To ln2 * 2 + 1
                stLineE2(cnt).stPoint.ptX = stLineE(cnt - ln2 - 1).stPoint.ptX
                stLineE2(cnt).stPoint.ptY = stLineE(cnt - ln2 - 1).stPoint.ptY
                stLineE2(cnt).enPoint.ptX = stLineE(cnt - ln2 - 1).enPoint.ptX
                stLineE2(cnt).enPoint.ptY = stLineE(cnt - ln2 - 1).enPoint.ptY
            Next

            '隣棟間を求める
            ReDim stPoly(0 To ln2)
            ' LinetoPoly fills stPoly from the rotated lines. Only its inAngle values are read
            ' below, to decide which offset corners get trimmed in both passes.
            Call LinetoPoly(stLineE, stPoly)

            '方向の処理
            chng_Lngth = 3000
            ln2 = UBound(stLineE)
            ReDim stLineE3(0 To ln2)

            For cnt = 0 To ln2

                stPntX = stLineE(cnt).stPoint.ptX
                stPntY = stLineE(cnt).stPoint.ptY
                enPntX = stLineE(cnt).enPoint.ptX
                enPntY = stLineE(cnt).enPoint.ptY

                d = 0
                ' VecParaMoveRight yields four values, read as the start and end of the moved
                ' line. Cross is reused to hold them, so d counts the fill here.
                For Each o In MyCal.VecParaMoveRight(stPntX, stPntY, enPntX, enPntY, chng_Lngth)
                    Cross(d) = CDbl(o)
                    d = d + 1
                Next

                stLineE3(cnt).stPoint.ptX = Cross(0)
                stLineE3(cnt).stPoint.ptY = Cross(1)
                stLineE3(cnt).enPoint.ptX = Cross(2)
                stLineE3(cnt).enPoint.ptY = Cross(3)

            Next

            '①まず、平行移動線の交点を捜す(最初の始点・終点は除く)
            'コーナー部分の切断
            For cnt = 1 To ln2
                stPntX = stLineE3(cnt).stPoint.ptX
                stPntY = stLineE3(cnt).stPoint.ptY
                enPntX = stLineE3(cnt).enPoint.ptX
                enPntY = stLineE3(cnt).enPoint.ptY
                If Abs(stPntX - enPntX) < 0.0001 And Abs(stPntY - enPntY) < 0.0001 Then
                    stLineE3(cnt).stPoint.ptX = stLineE3(cnt - 1).enPoint.ptX
                    stLineE3(cnt).stPoint.ptY = stLineE3(cnt - 1).enPoint.ptY
                    stLineE3(cnt).enPoint.ptX = stLineE3(cnt - 1).enPoint.ptX
                    stLineE3(cnt).enPoint.ptY = stLineE3(cnt - 1).enPoint.ptY
                End If

            Next

            cnt = 0
            stPntX = stLineE3(cnt).stPoint.ptX
            stPntY = stLineE3(cnt).stPoint.ptY
            enPntX = stLineE3(cnt).enPoint.ptX
            enPntY = stLineE3(cnt).enPoint.ptY

            If Abs(stPntX - enPntX) < 0.0001 And Abs(stPntY - enPntY) < 0.0001 Then
                stLineE3(cnt).stPoint.ptX = stLineE3(ln2).enPoint.ptX
                stLineE3(cnt).stPoint.ptY = stLineE3(ln2).enPoint.ptY
                stLineE3(cnt).enPoint.ptX = stLineE3(ln2).enPoint.ptX
                stLineE3(cnt).enPoint.ptY = stLineE3(ln2).enPoint.ptY
            End If


            ln2 = UBound(stLineE3)
            For cnt = 0 To ln2 - 1
                stPntX = stLineE3(cnt).stPoint.ptX
                stPntY = stLineE3(cnt).stPoint.ptY
                enPntX = stLineE3(cnt).enPoint.ptX
                enPntY = stLineE3(cnt).enPoint.ptY
                ' A junction is trimmed only where stPoly's angle is at most PI. The junction of
                ' lines cnt and cnt+1 is paired with stPoly(cnt+1), and the closing junction
                ' further down with stPoly(0).
                If stPoly(cnt + 1).inAngle <= PI Then
                    stPntX2 = stLineE3(cnt + 1).stPoint.ptX
                    stPntY2 = stLineE3(cnt + 1).stPoint.ptY
                    enPntX2 = stLineE3(cnt + 1).enPoint.ptX
                    enPntY2 = stLineE3(cnt + 1).enPoint.ptY
                    d = 0

                    ' When JdgLineIntSecS accepts the pair, the first value pair from LineIntSec
                    ' ends line cnt and the second starts line cnt+1, removing the overlap at that
                    ' corner.
                    If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                        For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                            Cross(d) = CDbl(o)
                            d = d + 1
                        Next

                        stLineE3(cnt).enPoint.ptX = Cross(0)
                        stLineE3(cnt).enPoint.ptY = Cross(1)
                        stLineE3(cnt + 1).stPoint.ptX = Cross(2)
                        stLineE3(cnt + 1).stPoint.ptY = Cross(3)

                    End If

                End If

            Next

            cnt = ln2
            stPntX = stLineE3(ln2).stPoint.ptX
            stPntY = stLineE3(ln2).stPoint.ptY
            enPntX = stLineE3(ln2).enPoint.ptX
            enPntY = stLineE3(ln2).enPoint.ptY
            stPntX2 = stLineE3(0).stPoint.ptX
            stPntY2 = stLineE3(0).stPoint.ptY
            enPntX2 = stLineE3(0).enPoint.ptX
            enPntY2 = stLineE3(0).enPoint.ptY

            If stPoly(0).inAngle <= PI Then

                d = 0

                If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                        Cross(d) = CDbl(o)
                        d = d + 1
                    Next

                    stLineE3(ln2).enPoint.ptX = Cross(0)
                    stLineE3(ln2).enPoint.ptY = Cross(1)
                    stLineE3(0).stPoint.ptX = Cross(2)
                    stLineE3(0).stPoint.ptY = Cross(3)

                End If

            End If

            ln2 = UBound(stLineE3)

            ' Lines two apart: when line cnt crosses line cnt+2, the line between them is squeezed
            ' into the single crossing point. In this 3000 pass these pairs are tried without any
            ' angle test.
            For cnt = 0 To ln2 - 2
                stPntX = stLineE3(cnt).stPoint.ptX
                stPntY = stLineE3(cnt).stPoint.ptY
                enPntX = stLineE3(cnt).enPoint.ptX
                enPntY = stLineE3(cnt).enPoint.ptY
                stPntX2 = stLineE3(cnt + 2).stPoint.ptX
                stPntY2 = stLineE3(cnt + 2).stPoint.ptY
                enPntX2 = stLineE3(cnt + 2).enPoint.ptX
                enPntY2 = stLineE3(cnt + 2).enPoint.ptY

                d = 0

                If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                        Cross(d) = CDbl(o)
                        d = d + 1
                    Next

                    ' The middle line keeps a zero-length entry rather than being removed, so the
                    ' array length and the stPoly pairing by index stay unchanged.
                    stLineE3(cnt).enPoint.ptX = Cross(0)
                    stLineE3(cnt).enPoint.ptY = Cross(1)
                    stLineE3(cnt + 1).stPoint.ptX = Cross(0)
                    stLineE3(cnt + 1).stPoint.ptY = Cross(1)
                    stLineE3(cnt + 1).enPoint.ptX = Cross(0)
                    stLineE3(cnt + 1).enPoint.ptY = Cross(1)
                    stLineE3(cnt + 2).stPoint.ptX = Cross(2)
                    stLineE3(cnt + 2).stPoint.ptY = Cross(3)

                End If

            Next

            cnt = ln2 - 1
            stPntX = stLineE3(cnt).stPoint.ptX
            stPntY = stLineE3(cnt).stPoint.ptY
            enPntX = stLineE3(cnt).enPoint.ptX
            enPntY = stLineE3(cnt).enPoint.ptY
            stPntX2 = stLineE3(0).stPoint.ptX
            stPntY2 = stLineE3(0).stPoint.ptY
            enPntX2 = stLineE3(0).enPoint.ptX
            enPntY2 = stLineE3(0).enPoint.ptY

            d = 0

            If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                    Cross(d) = CDbl(o)
                    d = d + 1
                Next

                stLineE3(cnt).enPoint.ptX = Cross(0)
                stLineE3(cnt).enPoint.ptY = Cross(1)
                stLineE3(cnt + 1).stPoint.ptX = Cross(0)
                stLineE3(cnt + 1).stPoint.ptY = Cross(1)
                stLineE3(cnt + 1).enPoint.ptX = Cross(0)
                stLineE3(cnt + 1).enPoint.ptY = Cross(1)
                stLineE3(0).stPoint.ptX = Cross(2)
                stLineE3(0).stPoint.ptY = Cross(3)

            End If

            cnt = ln2
            stPntX = stLineE3(cnt).stPoint.ptX
            stPntY = stLineE3(cnt).stPoint.ptY
            enPntX = stLineE3(cnt).enPoint.ptX
            enPntY = stLineE3(cnt).enPoint.ptY
            stPntX2 = stLineE3(1).stPoint.ptX
            stPntY2 = stLineE3(1).stPoint.ptY
            enPntX2 = stLineE3(1).enPoint.ptX
            enPntY2 = stLineE3(1).enPoint.ptY

            d = 0

            If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                    Cross(d) = CDbl(o)
                    d = d + 1
                Next

                stLineE3(cnt).enPoint.ptX = Cross(0)
                stLineE3(cnt).enPoint.ptY = Cross(1)
                stLineE3(0).stPoint.ptX = Cross(0)
                stLineE3(0).stPoint.ptY = Cross(1)
                stLineE3(0).enPoint.ptX = Cross(0)
                stLineE3(0).enPoint.ptY = Cross(1)
                stLineE3(1).stPoint.ptX = Cross(2)
                stLineE3(1).stPoint.ptY = Cross(3)

            End If


            ln2 = UBound(stLineE3)
            ' stLineE4 is a doubled snapshot of the trimmed 3000 lines. The merge loop reads
            ' candidate lines dd1-1 and dd1 from it, so changes that loop makes to stLineE3 are
            ' not seen through stLineE4.
            ReDim stLineE4(ln2 * 2 + 1)

            For cnt = 0 To ln2
                stLineE4(cnt).stPoint.ptX = stLineE3(cnt).stPoint.ptX
                stLineE4(cnt).stPoint.ptY = stLineE3(cnt).stPoint.ptY
                stLineE4(cnt).enPoint.ptX = stLineE3(cnt).enPoint.ptX
                stLineE4(cnt).enPoint.ptY = stLineE3(cnt).enPoint.ptY
            Next

            For cnt = ln2 + 1 To ln2 * 2 + 1
                stLineE4(cnt).stPoint.ptX = stLineE3(cnt - ln2 - 1).stPoint.ptX
                stLineE4(cnt).stPoint.ptY = stLineE3(cnt - ln2 - 1).stPoint.ptY
                stLineE4(cnt).enPoint.ptX = stLineE3(cnt - ln2 - 1).enPoint.ptX
                stLineE4(cnt).enPoint.ptY = stLineE3(cnt - ln2 - 1).enPoint.ptY
            Next

            ' When one axis of a candidate line has zero extent, a difference on the other axis
            ' below 0.001 selects the one-axis form of the ratio test.
            rtioLngth = 0.001

            '最近点を求める他点の検索
            e = -1

            '自画面での延焼線探索

            cnt = 0
            For dd1 = 2 To ln2
                markCross = 0
                stPntX = stLineE3(ln2).enPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntY = stLineE3(ln2).enPoint.ptY - stLineE(cnt).stPoint.ptY
                enPntX = stLineE3(cnt).stPoint.ptX - stLineE(cnt).stPoint.ptX
                enPntY = stLineE3(cnt).stPoint.ptY - stLineE(cnt).stPoint.ptY
                stPntXl = stLineE3(cnt).enPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntYl = stLineE3(cnt).enPoint.ptY - stLineE(cnt).stPoint.ptY
                PntX3 = stLineE3(dd1 - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                PntY3 = stLineE3(dd1 - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                PntX4 = stLineE3(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                PntY4 = stLineE3(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                stPntX2 = stLineE(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntY2 = stLineE(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                CrsPntXl = stLineE3(dd1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                CrsPntYl = stLineE3(dd1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                CrsPntX = stLineE3(dd1 - 1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                CrsPntY = stLineE3(dd1 - 1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                dd2 = 0

                If MyCal.JdgLineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl) = True And markCross < 1 Then
                    '延焼線多数の場合以降の「交点」を空交点にする
                    dd2 = dd1
                    f = 0
                    For Each o In MyCal.LineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl)
                        Cross(f) = CDbl(o)
                        f = f + 1
                    Next
                    stLineE3(cnt).enPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                    stLineE3(cnt).enPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                    For f = cnt + 1 To dd2 - 1
                        stLineE3(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                        stLineE3(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                        stLineE3(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                        stLineE3(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                    Next
                    stLineE3(dd2).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                    stLineE3(dd2).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                    e = dd2
                    markCross = 3
                End If
            Next

            '②、建築線よりとなるべき状態にする
            prvE = 0
            skpCnt = 0
            ' Main merge pass. For each later line cnt not already absorbed, candidate lines dd1
            ' ahead are tried four ways in order: curve against curve near both corners, the curve
            ' round corner cnt against line dd1-1, line against line, and the curve round corner
            ' dd1 against line cnt. A case runs only when no earlier case has set markCross for
            ' this dd1, and each hit collapses the lines between into one segment and moves e.
            For cnt = 1 To ln2 '最初を除く、除いた結果、連続する部分の最後と連続しない線とのアーク交点を修正する
                ' Lines below e were folded into an earlier merge and are not used as merge
                ' sources.
                If cnt >= e Then

                    For dd1 = cnt + 2 To cnt + ln2 - skpCnt
                        markCross = 0
                        ' Points are taken relative to the start of boundary line cnt. stPnt and
                        ' enPnt are the previous offset line's end and this line's start, which
                        ' bound the angle span round that corner. PntX3/PntX4 do the same round
                        ' corner dd1, whose position relative to corner cnt is stPntX2/stPntY2.
                        stPntX = stLineE3(cnt - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntY = stLineE3(cnt - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        enPntX = stLineE3(cnt).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        enPntY = stLineE3(cnt).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        stPntXl = stLineE3(cnt).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntYl = stLineE3(cnt).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        PntX3 = stLineE4(dd1 - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        PntY3 = stLineE4(dd1 - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        CrsPntX = stLineE4(dd1 - 1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        CrsPntY = stLineE4(dd1 - 1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        PntX4 = stLineE4(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        PntY4 = stLineE4(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        stPntX2 = stLineE2(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntY2 = stLineE2(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        CrsPntXl = stLineE4(dd1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        CrsPntYl = stLineE4(dd1).enPoint.ptY - stLineE(cnt).stPoint.ptY

                        '水平角度がなるべく5ｍ以上の延焼検討円外とする 、これを満たさない場合は～とする、場合分けを行う【《一つめの場合》】
                        If Sqrt(stPntX2 ^ 2 + stPntY2 ^ 2) < chng_Lngth * 2 Then

                            f = 0
                            ' ArcIntSec receives both corner spans, the radius twice and the
                            ' second corner's position. Its first pair is measured as an angle
                            ' from corner cnt and its second pair from corner dd1.
                            For Each o In MyCal.ArcIntSec(stPntX, stPntY, enPntX, enPntY, PntX3, PntY3, PntX4, PntY4, chng_Lngth, chng_Lngth, stPntX2, stPntY2 * 1)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st = MyCal.SegAngfrmOrgn(0, 0, stPntX, stPntY)
                            en = MyCal.SegAngfrmOrgn(0, 0, enPntX, enPntY)
                            ' An end angle below the start angle is raised by 2*PI so the span
                            ' increases, and the tests also try each found angle plus 2*PI.
                            ' Example: st = 6.11 and en = 0.17 give en = 6.46, and a found angle
                            ' of 0.09 passes as 0.09 + 2*PI = 6.37.
                            If en < st Then
                                en = en + PI * 2
                            End If
                            st2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX3, PntY3)
                            en2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX4, PntY4)
                            If en2 < st2 Then
                                en2 = en2 + PI * 2
                            End If
                            '敷地角度を求める
                            usAngl = MyCal.SegAngfrmOrgn(0, 0, Cross(0), Cross(1))
                            usAngl2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, Cross(2), Cross(3))
                            d = 0
                            ' When JdgSameAngle reports a span whose ends match, there is no span
                            ' to test and case 1 is skipped for this dd1.
                            If MyCal.JdgSameAngle(st, en) = True Or MyCal.JdgSameAngle(st2, en2) = True Then
                                '敷地境界線の角度が同じ場合は無関係
                            Else
                                ' Both found points must lie within their corner's span. A first
                                ' point with a zero x or zero y is treated as no result.
                                If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                 ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And Not Cross(0) * Cross(1) = 0) Then

                                    ' On a hit, line cnt becomes the segment between the two found
                                    ' points, and lines cnt+1 to dd1-1 are set to the same
                                    ' segment.
                                    d = dd1
                                    stLineE3(cnt).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE3(cnt).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE3(cnt).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE3(cnt).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY

                                    For f = cnt + 1 To d - 1
                                        If f <= ln2 Then
                                            stLineE3(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                            stLineE3(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                            stLineE3(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                            stLineE3(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                        Else
                                            stLineE3(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                            stLineE3(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                            stLineE3(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                            stLineE3(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                        End If
                                    Next

                                    e = d
                                    markCross = 1
                                End If
                            End If

                        End If

                        ' Case 2 tests the curve round corner cnt against offset line dd1-1 from
                        ' the snapshot. A hit ends the merge before line dd1-1, so d is dd1-1
                        ' rather than dd1.
                        If markCross < 1 Then

                            f = 0
                            For Each o In MyCal.ArcSegIntSec(stPntX, stPntY, enPntX, enPntY, CrsPntX, CrsPntY, PntX3, PntY3, chng_Lngth)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st = MyCal.SegAngfrmOrgn(0, 0, stPntX, stPntY)
                            en = MyCal.SegAngfrmOrgn(0, 0, enPntX, enPntY)
                            If en < st Then
                                en = en + PI * 2
                            End If

                            '敷地角度を求める
                            usAngl = MyCal.SegAngfrmOrgn(0, 0, Cross(0), Cross(1))

                            d = 0
                            ' A first point at the origin counts as no result. The second point
                            ' must lie on line dd1-1: its offset from the line's start divided by
                            ' the line's extent must be between 0 and 1 on each axis. For example,
                            ' an extent of 4000 with an offset of 1000 gives 0.25 and passes,
                            ' while an offset of 5000 gives 1.25 and fails.
                            If Not (Cross(0) = 0 And Cross(1) = 0) Then
                                If PntX3 - CrsPntX <> 0 And PntY3 - CrsPntY <> 0 Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) >= 0 And (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) <= 1 And _
                                        (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) >= 0 And (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                ElseIf PntX3 - CrsPntX <> 0 And PntY3 - CrsPntY < rtioLngth Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) >= 0 And (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                ElseIf PntX3 - CrsPntX < rtioLngth And PntY3 - CrsPntY <> 0 Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) >= 0 And (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                End If
                            End If

                            ' Line cnt becomes the found segment, line d restarts at the second
                            ' point, and the lines between collapse onto the segment, wrapping
                            ' past ln2 as in case 1.
                            If d = dd1 - 1 Then

                                stLineE3(cnt).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                stLineE3(cnt).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                stLineE3(cnt).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE3(cnt).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY

                                '交点からの延焼検討線で線の交点を穴交点にする
                                If d <= ln2 Then
                                    stLineE3(d).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE3(d).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                Else
                                    stLineE3(d - ln2 - 1).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE3(d - ln2 - 1).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                End If

                                For f = cnt + 1 To d - 1
                                    If f <= ln2 Then
                                        stLineE3(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                        stLineE3(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                        stLineE3(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                        stLineE3(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                    Else
                                        stLineE3(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                        stLineE3(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                        stLineE3(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                        stLineE3(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                    End If
                                Next

                                e = d
                                markCross = 2

                            End If

                        End If

                        ' Case 3 tests offset line cnt against offset line dd1 as straight lines.
                        ' On a crossing, line cnt ends at the first pair, line dd1 starts at the
                        ' second, and the lines between collapse.
                        dd2 = 0
                        If MyCal.JdgLineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl) = True And markCross < 1 Then
                            '延焼線多数の場合以降の「交点」を空交点にする
                            dd2 = dd1
                            f = 0
                            For Each o In MyCal.LineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next
                            stLineE3(cnt).enPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                            stLineE3(cnt).enPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                            If dd2 <= ln2 Then
                                stLineE3(dd2).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE3(dd2).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                            Else
                                stLineE3(dd2 - ln2 - 1).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE3(dd2 - ln2 - 1).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                            End If
                            For f = cnt + 1 To dd2 - 1
                                If f <= ln2 Then
                                    stLineE3(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE3(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE3(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE3(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                Else
                                    stLineE3(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE3(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE3(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE3(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                End If

                            Next
                            e = dd2
                            markCross = 3
                        End If

                        ' The same points are taken again relative to corner dd1
                        ' (stLineE2(dd1).stPoint). This makes stPntX2 and stPntY2 zero, so the
                        ' span round dd1 is measured from the origin.
                        stPntX = stLineE3(cnt - 1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntY = stLineE3(cnt - 1).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        enPntX = stLineE3(cnt).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        enPntY = stLineE3(cnt).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        stPntXl = stLineE3(cnt).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntYl = stLineE3(cnt).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        PntX3 = stLineE4(dd1 - 1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        PntY3 = stLineE4(dd1 - 1).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        PntX4 = stLineE4(dd1).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        PntY4 = stLineE4(dd1).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        stPntX2 = stLineE2(dd1).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntY2 = stLineE2(dd1).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        CrsPntXl = stLineE4(dd1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        CrsPntYl = stLineE4(dd1).enPoint.ptY - stLineE2(dd1).stPoint.ptY

                        ' Case 4 tests the curve round corner dd1 against offset line cnt. The
                        ' second pair must lie within corner dd1's span and the first pair on line
                        ' cnt by the same per-axis ratio rule. On a hit, line cnt ends at the
                        ' first pair and lines cnt+1 to dd1-1 collapse, while line dd1 itself is
                        ' left unmoved.
                        If markCross < 1 Then

                            f = 0
                            For Each o In MyCal.ArcSegIntSec(PntX3, PntY3, PntX4, PntY4, enPntX, enPntY, stPntXl, stPntYl, chng_Lngth)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX3, PntY3)
                            en2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX4, PntY4)
                            If en2 < st2 Then
                                en2 = en2 + PI * 2
                            End If
                            usAngl2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, Cross(2), Cross(3))

                            d = 0

                            If Not (Cross(2) = 0 And Cross(3) = 0) Then
                                If stPntXl - enPntX <> 0 And stPntYl - enPntY <> 0 Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(0) - enPntX) / (stPntXl - enPntX) >= 0 And (Cross(0) - enPntX) / (stPntXl - enPntX) <= 1 And _
                                        (Cross(1) - enPntY) / (stPntYl - enPntY) >= 0 And (Cross(1) - enPntY) / (stPntYl - enPntY) <= 1 Then
                                        d = dd1
                                    End If
                                ElseIf stPntXl - enPntX <> 0 And stPntYl - enPntY < rtioLngth Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(0) - enPntX) / (stPntXl - enPntX) >= 0 And (Cross(0) - enPntX) / (stPntXl - enPntX) <= 1 Then
                                        d = dd1
                                    End If
                                ElseIf stPntXl - enPntX < rtioLngth And stPntYl - enPntY <> 0 Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(1) - enPntY) / (stPntYl - enPntY) >= 0 And (Cross(1) - enPntY) / (stPntYl - enPntY) <= 1 Then
                                        d = dd1
                                    End If
                                End If
                            End If

                            If d = dd1 Then

                                stLineE3(cnt).enPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                stLineE3(cnt).enPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY

                                For f = cnt + 1 To d - 1
                                    If f <= ln2 Then
                                        stLineE3(f).stPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                        stLineE3(f).stPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY
                                        stLineE3(f).enPoint.ptX = Cross(2) + stLineE2(dd1).stPoint.ptX
                                        stLineE3(f).enPoint.ptY = Cross(3) + stLineE2(dd1).stPoint.ptY
                                    Else
                                        stLineE3(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                        stLineE3(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY
                                        stLineE3(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE2(dd1).stPoint.ptX
                                        stLineE3(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE2(dd1).stPoint.ptY
                                    End If
                                Next

                                e = d
                                markCross = 4

                            End If

                        End If

                    Next

                    ' When this cnt moved e forward, the next window is shortened by e-cnt so the
                    ' wrapped search does not reach lines already absorbed; otherwise the
                    ' shortening is reset. Example: cnt = 2 moving e from 0 to 4 gives skpCnt = 2,
                    ' cnt = 3 is then skipped as below e, and cnt = 4 searches dd1 = 6 to 4+ln2-2.
                    If e > prvE Then
                        skpCnt = e - cnt
                    Else
                        skpCnt = 0
                    End If
                    prvE = e

                End If
            Next

            '隣棟間最も大きい部分を採用する

            srch = 0
            ' Every end point of the merged 3000 lines must lie inside the rotated boundary still
            ' loaded in MyCal. A single outside point sets srch, and this rotation then gets no
            ' 3000 area.
            For d = 0 To UBound(stLineE3)

                stPntX = stLineE3(d).stPoint.ptX
                stPntY = stLineE3(d).stPoint.ptY
                enPntX = stLineE3(d).enPoint.ptX
                enPntY = stLineE3(d).enPoint.ptY

                If MyCal.JdgPntInPoly(stPntX, stPntY) = False Or MyCal.JdgPntInPoly(enPntX, enPntY) = False Then
                    srch = 1
                End If

            Next


            If srch = 0 Then

                ln2 = UBound(stLineE3)
                ReDim stLineET3(ln2 * 2)

                stLineET3(0).stPoint.ptX = stLineE3(0).stPoint.ptX
                stLineET3(0).stPoint.ptY = stLineE3(0).stPoint.ptY
                stLineET3(0).enPoint.ptX = stLineE3(0).enPoint.ptX
                stLineET3(0).enPoint.ptY = stLineE3(0).enPoint.ptY

                f = 1

                For cnt = 0 To ln2 - 1
                    stPntX = stLineE3(cnt).stPoint.ptX
                    stPntY = stLineE3(cnt).stPoint.ptY
                    enPntX = stLineE3(cnt).enPoint.ptX
                    enPntY = stLineE3(cnt).enPoint.ptY
                    stPntX2 = stLineE3(cnt + 1).stPoint.ptX
                    stPntY2 = stLineE3(cnt + 1).stPoint.ptY
                    enPntX2 = stLineE3(cnt + 1).enPoint.ptX
                    enPntY2 = stLineE3(cnt + 1).enPoint.ptY

                    If Abs(stPntX2 - enPntX) < 0.0001 And Abs(stPntY2 - enPntY) < 0.0001 Then
                        stLineET3(f).stPoint.ptX = stPntX2
                        stLineET3(f).stPoint.ptY = stPntY2
                        stLineET3(f).enPoint.ptX = enPntX2
                        stLineET3(f).enPoint.ptY = enPntY2
                        f = f + 1
                    Else
                        stLineET3(f).stPoint.ptX = enPntX
                        stLineET3(f).stPoint.ptY = enPntY
                        stLineET3(f).enPoint.ptX = stPntX2
                        stLineET3(f).enPoint.ptY = stPntY2
                        f = f + 1
                        stLineET3(f).stPoint.ptX = stPntX2
                        stLineET3(f).stPoint.ptY = stPntY2
                        stLineET3(f).enPoint.ptX = enPntX2
                        stLineET3(f).enPoint.ptY = enPntY2
                        f = f + 1
                    End If
                Next

                cnt = ln2
                stPntX = stLineE3(cnt).stPoint.ptX
                stPntY = stLineE3(cnt).stPoint.ptY
                enPntX = stLineE3(cnt).enPoint.ptX
                enPntY = stLineE3(cnt).enPoint.ptY
                stPntX2 = stLineE3(0).stPoint.ptX
                stPntY2 = stLineE3(0).stPoint.ptY
                enPntX2 = stLineE3(0).enPoint.ptX
                enPntY2 = stLineE3(0).enPoint.ptY

                If Not (Abs(stPntX2 - enPntX) < 0.0001 And Abs(stPntY2 - enPntY) < 0.0001) Then

                    stLineET3(f).stPoint.ptX = enPntX
                    stLineET3(f).stPoint.ptY = enPntY
                    stLineET3(f).enPoint.ptX = stPntX2
                    stLineET3(f).enPoint.ptY = stPntY2
                    f = f + 1
                End If

                ' f is now the number of lines in the outline.
                ReDim Preserve stLineET3(0 To f - 1)

                ln2 = UBound(stLineET3)
                ' The outline is loaded as MyCal's boundary and must pass ChckLine; LengthDft is
                ' set to 100 before the check. A rejection sets srch, so no area is taken.
                Calculation2D.LineBoundary(ln2)

                MyCal.LengthDft = 100

                For cnt = 0 To ln2
                    MyCal.BoundX1(cnt) = stLineET3(cnt).stPoint.ptX
                    MyCal.BoundY1(cnt) = stLineET3(cnt).stPoint.ptY
                    MyCal.BoundX2(cnt) = stLineET3(cnt).enPoint.ptX
                    MyCal.BoundY2(cnt) = stLineET3(cnt).enPoint.ptY
                Next

                If MyCal.ChckLine() = False Then
                    srch = 1
                End If

            End If

            etgBrdrArea3 = 0
            ' The area is taken only for an accepted outline, and Abs makes it independent of the
            ' outline's direction. stLineET3 stays Nothing until some rotation first builds an
            ' outline.
            If srch = 0 And stLineET3 IsNot Nothing Then
                etgBrdrArea3 = Abs(AreaCal(stLineET3))
            End If

            '5mについても調査する

            chng_Lngth = 5000
            ln2 = UBound(stLineE)
            ReDim stLineE5(0 To ln2)

            For cnt = 0 To ln2

                stPntX = stLineE(cnt).stPoint.ptX
                stPntY = stLineE(cnt).stPoint.ptY
                enPntX = stLineE(cnt).enPoint.ptX
                enPntY = stLineE(cnt).enPoint.ptY

                d = 0
                For Each o In MyCal.VecParaMoveRight(stPntX, stPntY, enPntX, enPntY, chng_Lngth)
                    Cross(d) = CDbl(o)
                    d = d + 1
                Next

                stLineE5(cnt).stPoint.ptX = Cross(0)
                stLineE5(cnt).stPoint.ptY = Cross(1)
                stLineE5(cnt).enPoint.ptX = Cross(2)
                stLineE5(cnt).enPoint.ptY = Cross(3)

            Next

            '①まず、平行移動線の交点を捜す(最初の始点・終点は除く)
            'コーナー部分の切断
            For cnt = 1 To ln2
                stPntX = stLineE5(cnt).stPoint.ptX
                stPntY = stLineE5(cnt).stPoint.ptY
                enPntX = stLineE5(cnt).enPoint.ptX
                enPntY = stLineE5(cnt).enPoint.ptY
                If Abs(stPntX - enPntX) < 0.0001 And Abs(stPntY - enPntY) < 0.0001 Then
                    stLineE5(cnt).stPoint.ptX = stLineE5(cnt - 1).enPoint.ptX
                    stLineE5(cnt).stPoint.ptY = stLineE5(cnt - 1).enPoint.ptY
                    stLineE5(cnt).enPoint.ptX = stLineE5(cnt - 1).enPoint.ptX
                    stLineE5(cnt).enPoint.ptY = stLineE5(cnt - 1).enPoint.ptY
                End If

            Next

            cnt = 0
            stPntX = stLineE5(cnt).stPoint.ptX
            stPntY = stLineE5(cnt).stPoint.ptY
            enPntX = stLineE5(cnt).enPoint.ptX
            enPntY = stLineE5(cnt).enPoint.ptY

            If Abs(stPntX - enPntX) < 0.0001 And Abs(stPntY - enPntY) < 0.0001 Then
                stLineE5(cnt).stPoint.ptX = stLineE5(ln2).enPoint.ptX
                stLineE5(cnt).stPoint.ptY = stLineE5(ln2).enPoint.ptY
                stLineE5(cnt).enPoint.ptX = stLineE5(ln2).enPoint.ptX
                stLineE5(cnt).enPoint.ptY = stLineE5(ln2).enPoint.ptY
            End If


            ln2 = UBound(stLineE5)
            For cnt = 0 To ln2 - 1
                stPntX = stLineE5(cnt).stPoint.ptX
                stPntY = stLineE5(cnt).stPoint.ptY
                enPntX = stLineE5(cnt).enPoint.ptX
                enPntY = stLineE5(cnt).enPoint.ptY
                ' Adjacent junctions are trimmed under the same angle rule, pairing junction
                ' cnt/cnt+1 with stPoly(cnt+1).
                If stPoly(cnt + 1).inAngle <= PI Then
                    stPntX2 = stLineE5(cnt + 1).stPoint.ptX
                    stPntY2 = stLineE5(cnt + 1).stPoint.ptY
                    enPntX2 = stLineE5(cnt + 1).enPoint.ptX
                    enPntY2 = stLineE5(cnt + 1).enPoint.ptY
                    d = 0

                    If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                        For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                            Cross(d) = CDbl(o)
                            d = d + 1
                        Next

                        stLineE5(cnt).enPoint.ptX = Cross(0)
                        stLineE5(cnt).enPoint.ptY = Cross(1)
                        stLineE5(cnt + 1).stPoint.ptX = Cross(2)
                        stLineE5(cnt + 1).stPoint.ptY = Cross(3)

                    End If

                End If

            Next

            cnt = ln2
            stPntX = stLineE5(ln2).stPoint.ptX
            stPntY = stLineE5(ln2).stPoint.ptY
            enPntX = stLineE5(ln2).enPoint.ptX
            enPntY = stLineE5(ln2).enPoint.ptY
            stPntX2 = stLineE5(0).stPoint.ptX
            stPntY2 = stLineE5(0).stPoint.ptY
            enPntX2 = stLineE5(0).enPoint.ptX
            enPntY2 = stLineE5(0).enPoint.ptY

            If stPoly(0).inAngle <= PI Then

                d = 0

                If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                        Cross(d) = CDbl(o)
                        d = d + 1
                    Next

                    stLineE5(ln2).enPoint.ptX = Cross(0)
                    stLineE5(ln2).enPoint.ptY = Cross(1)
                    stLineE5(0).stPoint.ptX = Cross(2)
                    stLineE5(0).stPoint.ptY = Cross(3)

                End If

            End If

            ln2 = UBound(stLineE5)

            For cnt = 0 To ln2 - 2
                stPntX = stLineE5(cnt).stPoint.ptX
                stPntY = stLineE5(cnt).stPoint.ptY
                enPntX = stLineE5(cnt).enPoint.ptX
                enPntY = stLineE5(cnt).enPoint.ptY


                ' Unlike the 3000 pass, a two-apart pair here is tried only when
                ' stPoly(cnt+2).inAngle is at most PI. The wrap-around pairs check stPoly(0) and
                ' stPoly(1).
                If stPoly(cnt + 2).inAngle <= PI Then

                    stPntX2 = stLineE5(cnt + 2).stPoint.ptX
                    stPntY2 = stLineE5(cnt + 2).stPoint.ptY
                    enPntX2 = stLineE5(cnt + 2).enPoint.ptX
                    enPntY2 = stLineE5(cnt + 2).enPoint.ptY

                    d = 0

                    If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                        For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                            Cross(d) = CDbl(o)
                            d = d + 1
                        Next

                        stLineE5(cnt).enPoint.ptX = Cross(0)
                        stLineE5(cnt).enPoint.ptY = Cross(1)
                        stLineE5(cnt + 1).stPoint.ptX = Cross(0)
                        stLineE5(cnt + 1).stPoint.ptY = Cross(1)
                        stLineE5(cnt + 1).enPoint.ptX = Cross(0)
                        stLineE5(cnt + 1).enPoint.ptY = Cross(1)
                        stLineE5(cnt + 2).stPoint.ptX = Cross(2)
                        stLineE5(cnt + 2).stPoint.ptY = Cross(3)

                    End If

                End If
            Next

            cnt = ln2 - 1
            stPntX = stLineE5(cnt).stPoint.ptX
            stPntY = stLineE5(cnt).stPoint.ptY
            enPntX = stLineE5(cnt).enPoint.ptX
            enPntY = stLineE5(cnt).enPoint.ptY

            If stPoly(0).inAngle <= PI Then
                stPntX2 = stLineE5(0).stPoint.ptX
                stPntY2 = stLineE5(0).stPoint.ptY
                enPntX2 = stLineE5(0).enPoint.ptX
                enPntY2 = stLineE5(0).enPoint.ptY

                d = 0

                If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                        Cross(d) = CDbl(o)
                        d = d + 1
                    Next

                    stLineE5(cnt).enPoint.ptX = Cross(0)
                    stLineE5(cnt).enPoint.ptY = Cross(1)
                    stLineE5(cnt + 1).stPoint.ptX = Cross(0)
                    stLineE5(cnt + 1).stPoint.ptY = Cross(1)
                    stLineE5(cnt + 1).enPoint.ptX = Cross(0)
                    stLineE5(cnt + 1).enPoint.ptY = Cross(1)
                    stLineE5(0).stPoint.ptX = Cross(2)
                    stLineE5(0).stPoint.ptY = Cross(3)

                End If

            End If

            cnt = ln2
            stPntX = stLineE5(cnt).stPoint.ptX
            stPntY = stLineE5(cnt).stPoint.ptY
            enPntX = stLineE5(cnt).enPoint.ptX
            enPntY = stLineE5(cnt).enPoint.ptY
            If stPoly(1).inAngle <= PI Then
                stPntX2 = stLineE5(1).stPoint.ptX
                stPntY2 = stLineE5(1).stPoint.ptY
                enPntX2 = stLineE5(1).enPoint.ptX
                enPntY2 = stLineE5(1).enPoint.ptY

                d = 0

                If MyCal.JdgLineIntSecS(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                    For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                        Cross(d) = CDbl(o)
                        d = d + 1
                    Next

                    stLineE5(cnt).enPoint.ptX = Cross(0)
                    stLineE5(cnt).enPoint.ptY = Cross(1)
                    stLineE5(0).stPoint.ptX = Cross(0)
                    stLineE5(0).stPoint.ptY = Cross(1)
                    stLineE5(0).enPoint.ptX = Cross(0)
                    stLineE5(0).enPoint.ptY = Cross(1)
                    stLineE5(1).stPoint.ptX = Cross(2)
                    stLineE5(1).stPoint.ptY = Cross(3)

                End If

            End If


            ln2 = UBound(stLineE5)
            ' stLineE4 is rebuilt as a doubled snapshot of the trimmed 5000 lines and replaces the
            ' 3000 snapshot.
            ReDim stLineE4(ln2 * 2 + 1)

            For cnt = 0 To ln2
                stLineE4(cnt).stPoint.ptX = stLineE5(cnt).stPoint.ptX
                stLineE4(cnt).stPoint.ptY = stLineE5(cnt).stPoint.ptY
                stLineE4(cnt).enPoint.ptX = stLineE5(cnt).enPoint.ptX
                stLineE4(cnt).enPoint.ptY = stLineE5(cnt).enPoint.ptY
            Next

            For cnt = ln2 + 1 To ln2 * 2 + 1
                stLineE4(cnt).stPoint.ptX = stLineE5(cnt - ln2 - 1).stPoint.ptX
                stLineE4(cnt).stPoint.ptY = stLineE5(cnt - ln2 - 1).stPoint.ptY
                stLineE4(cnt).enPoint.ptX = stLineE5(cnt - ln2 - 1).enPoint.ptX
                stLineE4(cnt).enPoint.ptY = stLineE5(cnt - ln2 - 1).enPoint.ptY
            Next

            '最近点を求める他点の検索
            e = -1

            '自画面での延焼線探索

            cnt = 0
            For dd1 = 2 To ln2
                markCross = 0
                stPntX = stLineE5(ln2).enPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntY = stLineE5(ln2).enPoint.ptY - stLineE(cnt).stPoint.ptY
                enPntX = stLineE5(cnt).stPoint.ptX - stLineE(cnt).stPoint.ptX
                enPntY = stLineE5(cnt).stPoint.ptY - stLineE(cnt).stPoint.ptY
                stPntXl = stLineE5(cnt).enPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntYl = stLineE5(cnt).enPoint.ptY - stLineE(cnt).stPoint.ptY
                PntX3 = stLineE5(dd1 - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                PntY3 = stLineE5(dd1 - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                PntX4 = stLineE5(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                PntY4 = stLineE5(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                stPntX2 = stLineE(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                stPntY2 = stLineE(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                CrsPntXl = stLineE5(dd1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                CrsPntYl = stLineE5(dd1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                CrsPntX = stLineE5(dd1 - 1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                CrsPntY = stLineE5(dd1 - 1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                dd2 = 0

                If MyCal.JdgLineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl) = True And markCross < 1 Then
                    '延焼線多数の場合以降の「交点」を空交点にする
                    dd2 = dd1
                    f = 0
                    For Each o In MyCal.LineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl)
                        Cross(f) = CDbl(o)
                        f = f + 1
                    Next
                    stLineE5(cnt).enPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                    stLineE5(cnt).enPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                    For f = cnt + 1 To dd2 - 1
                        stLineE5(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                        stLineE5(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                        stLineE5(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                        stLineE5(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                    Next
                    stLineE5(dd2).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                    stLineE5(dd2).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                    e = dd2
                    markCross = 3
                End If
            Next

            '②、建築線よりとなるべき状態にする
            prvE = 0
            skpCnt = 0
            ' Same four-case merge as for the 3000 lines, applied to stLineE5 with radius 5000 and
            ' corner cutoff 10000. stLineE2 still supplies the corner positions.
            For cnt = 1 To ln2 '最初を除く、除いた結果、連続する部分の最後と連続しない線とのアーク交点を修正する
                If cnt >= e Then
                    For dd1 = cnt + 2 To cnt + ln2 - skpCnt
                        markCross = 0
                        stPntX = stLineE5(cnt - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntY = stLineE5(cnt - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        enPntX = stLineE5(cnt).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        enPntY = stLineE5(cnt).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        stPntXl = stLineE5(cnt).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntYl = stLineE5(cnt).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        PntX3 = stLineE4(dd1 - 1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        PntY3 = stLineE4(dd1 - 1).enPoint.ptY - stLineE(cnt).stPoint.ptY
                        CrsPntX = stLineE4(dd1 - 1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        CrsPntY = stLineE4(dd1 - 1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        PntX4 = stLineE4(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        PntY4 = stLineE4(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        stPntX2 = stLineE2(dd1).stPoint.ptX - stLineE(cnt).stPoint.ptX
                        stPntY2 = stLineE2(dd1).stPoint.ptY - stLineE(cnt).stPoint.ptY
                        CrsPntXl = stLineE4(dd1).enPoint.ptX - stLineE(cnt).stPoint.ptX
                        CrsPntYl = stLineE4(dd1).enPoint.ptY - stLineE(cnt).stPoint.ptY

                        '水平角度がなるべく5ｍ以上の延焼検討円外とする 、これを満たさない場合は～とする、場合分けを行う【《一つめの場合》】
                        If Sqrt(stPntX2 ^ 2 + stPntY2 ^ 2) < chng_Lngth * 2 Then

                            f = 0
                            For Each o In MyCal.ArcIntSec(stPntX, stPntY, enPntX, enPntY, PntX3, PntY3, PntX4, PntY4, chng_Lngth, chng_Lngth, stPntX2, stPntY2 * 1)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st = MyCal.SegAngfrmOrgn(0, 0, stPntX, stPntY)
                            en = MyCal.SegAngfrmOrgn(0, 0, enPntX, enPntY)
                            If en < st Then
                                en = en + PI * 2
                            End If
                            st2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX3, PntY3)
                            en2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX4, PntY4)
                            If en2 < st2 Then
                                en2 = en2 + PI * 2
                            End If
                            '敷地角度を求める
                            usAngl = MyCal.SegAngfrmOrgn(0, 0, Cross(0), Cross(1))
                            usAngl2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, Cross(2), Cross(3))
                            d = 0
                            If MyCal.JdgSameAngle(st, en) = True Or MyCal.JdgSameAngle(st2, en2) = True Then
                                '敷地境界線の角度が同じ場合は無関係
                            Else
                                If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                 ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And Not Cross(0) * Cross(1) = 0) Then

                                    d = dd1
                                    stLineE5(cnt).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE5(cnt).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE5(cnt).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE5(cnt).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY

                                    For f = cnt + 1 To d - 1
                                        If f <= ln2 Then
                                            stLineE5(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                            stLineE5(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                            stLineE5(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                            stLineE5(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                        Else
                                            stLineE5(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                            stLineE5(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                            stLineE5(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                            stLineE5(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                        End If
                                    Next

                                    e = d
                                    markCross = 1
                                End If
                            End If

                        End If

                        If markCross < 1 Then

                            f = 0
                            For Each o In MyCal.ArcSegIntSec(stPntX, stPntY, enPntX, enPntY, CrsPntX, CrsPntY, PntX3, PntY3, chng_Lngth)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st = MyCal.SegAngfrmOrgn(0, 0, stPntX, stPntY)
                            en = MyCal.SegAngfrmOrgn(0, 0, enPntX, enPntY)
                            If en < st Then
                                en = en + PI * 2
                            End If

                            '敷地角度を求める
                            usAngl = MyCal.SegAngfrmOrgn(0, 0, Cross(0), Cross(1))

                            d = 0
                            If Not (Cross(0) = 0 And Cross(1) = 0) Then
                                If PntX3 - CrsPntX <> 0 And PntY3 - CrsPntY <> 0 Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) >= 0 And (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) <= 1 And _
                                        (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) >= 0 And (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                ElseIf PntX3 - CrsPntX <> 0 And PntY3 - CrsPntY < rtioLngth Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) >= 0 And (Cross(2) - CrsPntX) / (PntX3 - CrsPntX) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                ElseIf PntX3 - CrsPntX < rtioLngth And PntY3 - CrsPntY <> 0 Then
                                    If (((usAngl >= st And usAngl <= en) Or (usAngl + PI * 2 >= st And usAngl + PI * 2 <= en)) And _
                                        (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) >= 0 And (Cross(3) - CrsPntY) / (PntY3 - CrsPntY) <= 1) Then
                                        d = dd1 - 1
                                    End If
                                End If
                            End If

                            If d = dd1 - 1 Then

                                stLineE5(cnt).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                stLineE5(cnt).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                stLineE5(cnt).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE5(cnt).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY

                                '交点からの延焼検討線で線の交点を穴交点にする
                                If d <= ln2 Then
                                    stLineE5(d).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE5(d).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                Else
                                    stLineE5(d - ln2 - 1).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE5(d - ln2 - 1).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                End If

                                For f = cnt + 1 To d - 1
                                    If f <= ln2 Then
                                        stLineE5(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                        stLineE5(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                        stLineE5(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                        stLineE5(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                    Else
                                        stLineE5(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                        stLineE5(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                        stLineE5(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                        stLineE5(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                    End If
                                Next

                                e = d
                                markCross = 2

                            End If

                        End If


                        dd2 = 0
                        If MyCal.JdgLineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl) = True And markCross < 1 Then
                            '延焼線多数の場合以降の「交点」を空交点にする
                            dd2 = dd1
                            f = 0

                            For Each o In MyCal.LineIntSec(enPntX, enPntY, stPntXl, stPntYl, PntX4, PntY4, CrsPntXl, CrsPntYl)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next
                            stLineE5(cnt).enPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                            stLineE5(cnt).enPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                            If dd2 <= ln2 Then
                                stLineE5(dd2).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE5(dd2).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                            Else
                                stLineE5(dd2 - ln2 - 1).stPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                stLineE5(dd2 - ln2 - 1).stPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                            End If

                            For f = cnt + 1 To dd2 - 1
                                If f <= ln2 Then
                                    stLineE5(f).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE5(f).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE5(f).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE5(f).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                Else
                                    stLineE5(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE(cnt).stPoint.ptX
                                    stLineE5(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE(cnt).stPoint.ptY
                                    stLineE5(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE(cnt).stPoint.ptX
                                    stLineE5(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE(cnt).stPoint.ptY
                                End If
                            Next

                            e = dd2
                            markCross = 3
                        End If

                        stPntX = stLineE5(cnt - 1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntY = stLineE5(cnt - 1).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        enPntX = stLineE5(cnt).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        enPntY = stLineE5(cnt).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        stPntXl = stLineE5(cnt).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntYl = stLineE5(cnt).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        PntX3 = stLineE4(dd1 - 1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        PntY3 = stLineE4(dd1 - 1).enPoint.ptY - stLineE2(dd1).stPoint.ptY
                        PntX4 = stLineE4(dd1).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        PntY4 = stLineE4(dd1).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        stPntX2 = stLineE2(dd1).stPoint.ptX - stLineE2(dd1).stPoint.ptX
                        stPntY2 = stLineE2(dd1).stPoint.ptY - stLineE2(dd1).stPoint.ptY
                        CrsPntXl = stLineE4(dd1).enPoint.ptX - stLineE2(dd1).stPoint.ptX
                        CrsPntYl = stLineE4(dd1).enPoint.ptY - stLineE2(dd1).stPoint.ptY

                        If markCross < 1 Then

                            f = 0
                            For Each o In MyCal.ArcSegIntSec(PntX3, PntY3, PntX4, PntY4, enPntX, enPntY, stPntXl, stPntYl, chng_Lngth)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            st2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX3, PntY3)
                            en2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, PntX4, PntY4)
                            If en2 < st2 Then
                                en2 = en2 + PI * 2
                            End If
                            usAngl2 = MyCal.SegAngfrmOrgn(stPntX2, stPntY2, Cross(2), Cross(3))

                            d = 0

                            If Not (Cross(2) = 0 And Cross(3) = 0) Then
                                If stPntXl - enPntX <> 0 And stPntYl - enPntY <> 0 Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(0) - enPntX) / (stPntXl - enPntX) >= 0 And (Cross(0) - enPntX) / (stPntXl - enPntX) <= 1 And _
                                        (Cross(1) - enPntY) / (stPntYl - enPntY) >= 0 And (Cross(1) - enPntY) / (stPntYl - enPntY) <= 1 Then
                                        d = dd1
                                    End If
                                ElseIf stPntXl - enPntX <> 0 And stPntYl - enPntY < rtioLngth Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(0) - enPntX) / (stPntXl - enPntX) >= 0 And (Cross(0) - enPntX) / (stPntXl - enPntX) <= 1 Then
                                        d = dd1
                                    End If
                                ElseIf stPntXl - enPntX < rtioLngth And stPntYl - enPntY <> 0 Then
                                    If ((usAngl2 >= st2 And usAngl2 <= en2) Or (usAngl2 + PI * 2 >= st2 And usAngl2 + PI * 2 <= en2)) And _
                                        (Cross(1) - enPntY) / (stPntYl - enPntY) >= 0 And (Cross(1) - enPntY) / (stPntYl - enPntY) <= 1 Then
                                        d = dd1
                                    End If
                                End If
                            End If

                            If d = dd1 Then

                                stLineE5(cnt).enPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                stLineE5(cnt).enPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY

                                For f = cnt + 1 To d - 1
                                    If f <= ln2 Then
                                        stLineE5(f).stPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                        stLineE5(f).stPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY
                                        stLineE5(f).enPoint.ptX = Cross(2) + stLineE2(dd1).stPoint.ptX
                                        stLineE5(f).enPoint.ptY = Cross(3) + stLineE2(dd1).stPoint.ptY
                                    Else
                                        stLineE5(f - ln2 - 1).stPoint.ptX = Cross(0) + stLineE2(dd1).stPoint.ptX
                                        stLineE5(f - ln2 - 1).stPoint.ptY = Cross(1) + stLineE2(dd1).stPoint.ptY
                                        stLineE5(f - ln2 - 1).enPoint.ptX = Cross(2) + stLineE2(dd1).stPoint.ptX
                                        stLineE5(f - ln2 - 1).enPoint.ptY = Cross(3) + stLineE2(dd1).stPoint.ptY
                                    End If
                                Next

                                e = d
                                markCross = 4

                            End If

                        End If

                    Next

                    If e > prvE Then
                        skpCnt = e - cnt
                    Else
                        skpCnt = 0
                    End If
                    prvE = e

                End If
            Next

            ' The 5000 lines are checked only when the 3000 outline was accepted. stLineET3 is
            ' loaded as the polygon, and each 5000 end point must lie inside it.
            If srch = 0 Then

                srch5 = 0
                ln2 = UBound(stLineET3)

                Calculation2D.LineBoundary(ln2)

                For cnt = 0 To ln2
                    MyCal.BoundX1(cnt) = stLineET3(cnt).stPoint.ptX
                    MyCal.BoundY1(cnt) = stLineET3(cnt).stPoint.ptY
                    MyCal.BoundX2(cnt) = stLineET3(cnt).enPoint.ptX
                    MyCal.BoundY2(cnt) = stLineET3(cnt).enPoint.ptY
                Next

                For d = 0 To UBound(stLineE5)

                    stPntX = stLineE5(d).stPoint.ptX
                    stPntY = stLineE5(d).stPoint.ptY
                    enPntX = stLineE5(d).enPoint.ptX
                    enPntY = stLineE5(d).enPoint.ptY

                    If MyCal.JdgPntInPoly(stPntX, stPntY) = False Or MyCal.JdgPntInPoly(enPntX, enPntY) = False Then
                        srch5 = 1
                    End If

                Next

                '円アークのデータは残っていない為、調査方法 注意!!!

                If srch5 = 0 Then

                    ln2 = UBound(stLineE5)
                    ' The closed 5000 outline is built the same way as the 3000 one, with joining
                    ' segments wherever consecutive lines fail to meet within 0.0001.
                    ReDim stLineET5(ln2 * 2)

                    stLineET5(0).stPoint.ptX = stLineE5(0).stPoint.ptX
                    stLineET5(0).stPoint.ptY = stLineE5(0).stPoint.ptY
                    stLineET5(0).enPoint.ptX = stLineE5(0).enPoint.ptX
                    stLineET5(0).enPoint.ptY = stLineE5(0).enPoint.ptY

                    f = 1

                    For cnt = 0 To ln2 - 1
                        stPntX = stLineE5(cnt).stPoint.ptX
                        stPntY = stLineE5(cnt).stPoint.ptY
                        enPntX = stLineE5(cnt).enPoint.ptX
                        enPntY = stLineE5(cnt).enPoint.ptY
                        stPntX2 = stLineE5(cnt + 1).stPoint.ptX
                        stPntY2 = stLineE5(cnt + 1).stPoint.ptY
                        enPntX2 = stLineE5(cnt + 1).enPoint.ptX
                        enPntY2 = stLineE5(cnt + 1).enPoint.ptY

                        If Abs(stPntX2 - enPntX) < 0.0001 And Abs(stPntY2 - enPntY) < 0.0001 Then
                            stLineET5(f).stPoint.ptX = stPntX2
                            stLineET5(f).stPoint.ptY = stPntY2
                            stLineET5(f).enPoint.ptX = enPntX2
                            stLineET5(f).enPoint.ptY = enPntY2
                            f = f + 1
                        Else
                            stLineET5(f).stPoint.ptX = enPntX
                            stLineET5(f).stPoint.ptY = enPntY
                            stLineET5(f).enPoint.ptX = stPntX2
                            stLineET5(f).enPoint.ptY = stPntY2
                            f = f + 1
                            stLineET5(f).stPoint.ptX = stPntX2
                            stLineET5(f).stPoint.ptY = stPntY2
                            stLineET5(f).enPoint.ptX = enPntX2
                            stLineET5(f).enPoint.ptY = enPntY2
                            f = f + 1
                        End If
                    Next

                    cnt = ln2
                    stPntX = stLineE5(cnt).stPoint.ptX
                    stPntY = stLineE5(cnt).stPoint.ptY
                    enPntX = stLineE5(cnt).enPoint.ptX
                    enPntY = stLineE5(cnt).enPoint.ptY
                    stPntX2 = stLineE5(0).stPoint.ptX
                    stPntY2 = stLineE5(0).stPoint.ptY
                    enPntX2 = stLineE5(0).enPoint.ptX
                    enPntY2 = stLineE5(0).enPoint.ptY

                    If Not (Abs(stPntX2 - enPntX) < 0.0001 And Abs(stPntY2 - enPntY) < 0.0001) Then
                        stLineET5(f).stPoint.ptX = enPntX
                        stLineET5(f).stPoint.ptY = enPntY
                        stLineET5(f).enPoint.ptX = stPntX2
                        stLineET5(f).enPoint.ptY = stPntY2
                        f = f + 1
                    End If

                    ReDim Preserve stLineET5(0 To f - 1)

                    srch5 = 0

                    ln2 = UBound(stLineET5)

                    ' The 5000 outline replaces the 3000 outline in MyCal's boundary before
                    ' ChckLine checks it.
                    Calculation2D.LineBoundary(ln2)

                    MyCal.LengthDft = 100

                    For cnt = 0 To ln2
                        MyCal.BoundX1(cnt) = stLineET5(cnt).stPoint.ptX
                        MyCal.BoundY1(cnt) = stLineET5(cnt).stPoint.ptY
                        MyCal.BoundX2(cnt) = stLineET5(cnt).enPoint.ptX
                        MyCal.BoundY2(cnt) = stLineET5(cnt).enPoint.ptY
                    Next

                    If MyCal.ChckLine() = False Then
                        srch5 = 1
                    End If

                End If

            End If

            etgBrdrArea5 = 0
            ' The 5000 area is taken only when srch5 is 0 and an outline exists.
            If srch5 = 0 And stLineET5 IsNot Nothing Then
                etgBrdrArea5 = Abs(AreaCal(stLineET5))
            End If

            ' A rotation is scored by the sum of both areas. For example, 30 000 000 + 12 000 000
            ' = 42 000 000 beats a rotation scoring 35 000 000 + 5 000 000 = 40 000 000, even
            ' though that rotation's 3000 area is larger.
            Dim etgBrdrAreaSum As Double = etgBrdrArea3 + etgBrdrArea5

            If etgBrdrAreaSum > etgBrdrMaxArea5 Then
                etgBrdrMaxArea5 = etgBrdrAreaSum
                ln2 = UBound(stLineE)
                ' The best rotation's lines are copied element by element, because the next
                ' rotation overwrites stLineE and reallocates stLineE3 and stLineE5.
                ReDim stLineEM(ln2)
                For cnt = 0 To ln2
                    stLineEM(cnt).stPoint.ptX = stLineE(cnt).stPoint.ptX
                    stLineEM(cnt).stPoint.ptY = stLineE(cnt).stPoint.ptY
                    stLineEM(cnt).enPoint.ptX = stLineE(cnt).enPoint.ptX
                    stLineEM(cnt).enPoint.ptY = stLineE(cnt).enPoint.ptY
                Next

                ' The 3000 lines are stored only with a positive 3000 area. The 5000 lines are
                ' stored with a positive 5000 area and set to Nothing otherwise, so the end of the
                ' method can tell which results exist.
                If etgBrdrArea3 > 0 Then
                    ReDim stLineEM3(ln2)
                    For cnt = 0 To ln2
                        stLineEM3(cnt).stPoint.ptX = stLineE3(cnt).stPoint.ptX
                        stLineEM3(cnt).stPoint.ptY = stLineE3(cnt).stPoint.ptY
                        stLineEM3(cnt).enPoint.ptX = stLineE3(cnt).enPoint.ptX
                        stLineEM3(cnt).enPoint.ptY = stLineE3(cnt).enPoint.ptY
                    Next
                End If

                If etgBrdrArea5 > 0 Then
                    ReDim stLineEM5(ln2)
                    For cnt = 0 To ln2
                        stLineEM5(cnt).stPoint.ptX = stLineE5(cnt).stPoint.ptX
                        stLineEM5(cnt).stPoint.ptY = stLineE5(cnt).stPoint.ptY
                        stLineEM5(cnt).enPoint.ptX = stLineE5(cnt).enPoint.ptX
                        stLineEM5(cnt).enPoint.ptY = stLineE5(cnt).enPoint.ptY
                    Next
                Else
                    stLineEM5 = Nothing
                End If
            End If

        Next

        ReDim stLineE(0)
        ' stLineE takes the winning rotation's boundary. If no rotation ever beat the starting
        ' threshold, stLineEM is Nothing and so is stLineE.
        stLineE = stLineEM

        ' Without a stored 3000 result, a warning asks the user to check the site size or the way
        ' boundary lines are joined, and both offset sets become empty.
        If stLineEM3 Is Nothing Then
            MessageBox.Show("延焼線を描画できません。敷地の大きさを確認して下さい。また、" & vbCrLf & _
                            "境界線の結合方法を変更すると改善する場合があります。", _
                            "エラー", MessageBoxButtons.OK, _
                            MessageBoxIcon.Warning)
            ' ReDim with -1 gives a zero-length array, so UBound is -1 and the clipping loops
            ' below run zero times.
            ReDim stLineE3(-1)
            ReDim stLineE5(-1)
        Else
            ReDim stLineE3(0)
            stLineE3 = stLineEM3
            ' The 5000 result is optional. Its absence gives a separate warning and an empty
            ' stLineE5, while the 3000 lines are kept.
            If stLineEM5 Is Nothing Then
                MessageBox.Show("5ｍ延焼線を描画できません。敷地の大きさを確認して下さい。また、" & vbCrLf & _
                                "境界線の結合方法を変更すると改善する場合があります。", _
                                "エラー", MessageBoxButtons.OK, _
                                MessageBoxIcon.Warning)
                ReDim stLineE5(-1)
            Else
                ReDim stLineE5(0)
                stLineE5 = stLineEM5
            End If
        End If

        ' The result and flag arrays are allocated here using the ln2 last set above. The
        ' clipped-line arrays are trimmed to their used count after filling, while the flag arrays
        ' keep this size.
        ReDim stLineER3(ln2), stLineER5(ln2), stEdgBrdr3(ln2), stEdgBrdr5(ln2)

        '描画される線を修正する

        SiteLineModify()

        '敷地形状内に修正する
        ln2 = UBound(iLineMod)

        ' iLineMod, as it stands after SiteLineModify, is loaded as MyCal's boundary, so every
        ' JdgPntInPoly below tests against it.
        Calculation2D.LineBoundary(ln2)

        For cnt = 0 To ln2
            MyCal.BoundX1(cnt) = iLineMod(cnt).stPoint.ptX
            MyCal.BoundY1(cnt) = iLineMod(cnt).stPoint.ptY
            MyCal.BoundX2(cnt) = iLineMod(cnt).enPoint.ptX
            MyCal.BoundY2(cnt) = iLineMod(cnt).enPoint.ptY
        Next

        If stLineE3 IsNot Nothing Then

            ln2 = UBound(stLineE3)

            d = 0
            ' Each 3000 line falls into one of four cases by which of its ends are inside
            ' iLineMod. d counts the lines written, and stEdgBrdr3(d) marks each end True when it
            ' is the line's own point and False when it came from a crossing with iLineMod.
            For ix = 0 To ln2

                stPntX = stLineE3(ix).stPoint.ptX
                stPntY = stLineE3(ix).stPoint.ptY
                enPntX = stLineE3(ix).enPoint.ptX
                enPntY = stLineE3(ix).enPoint.ptY

                If (MyCal.JdgPntInPoly(stPntX, stPntY) = True And MyCal.JdgPntInPoly(enPntX, enPntY) = True) Then

                    stLineER3(d).stPoint.ptX = stPntX
                    stLineER3(d).stPoint.ptY = stPntY
                    stLineER3(d).enPoint.ptX = enPntX
                    stLineER3(d).enPoint.ptY = enPntY
                    stEdgBrdr3(d).StrPnt = True
                    stEdgBrdr3(d).EndPnt = True

                    '③建物が外南側にある場合、できる限り外側の結果を得る必要がある。
                    d = d + 1

                ElseIf MyCal.JdgPntInPoly(stPntX, stPntY) = True And MyCal.JdgPntInPoly(enPntX, enPntY) = False Then

                    stLineER3(d).stPoint.ptX = stPntX
                    stLineER3(d).stPoint.ptY = stPntY

                    For dd1 = 0 To UBound(iLineMod)

                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        ' The first iLineMod edge, in array order, that JdgLineIntSec2 accepts
                        ' gives the new end. The search stops there without comparing later edges.
                        If MyCal.JdgLineIntSec2(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                            f = 0
                            For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            stLineER3(d).enPoint.ptX = Cross(0)
                            stLineER3(d).enPoint.ptY = Cross(1)

                            ' dst is the squared distance from the line's start to the crossing.
                            ' When it lies strictly between 0.0001 and 1, the original end is kept
                            ' instead. For example, a crossing 0.5 from the start gives 0.25 and
                            ' restores the end, while a crossing exactly at the start gives 0 and
                            ' is kept.
                            Dim dst As Double = Math.Abs((stPntX - Cross(0)) ^ 2 + (stPntY - Cross(1)) ^ 2)

                            '交点が端点にごく近い場合は元の端点を採用する
                            If dst < 1 And dst > 0.0001 Then
                                stLineER3(d).enPoint.ptX = enPntX
                                stLineER3(d).enPoint.ptY = enPntY
                            End If

                            Exit For

                        End If

                    Next

                    ' Start kept, end cut: the flags record True for the start and False for the
                    ' end.
                    stEdgBrdr3(d).StrPnt = True
                    stEdgBrdr3(d).EndPnt = False

                    d = d + 1

                ElseIf MyCal.JdgPntInPoly(stPntX, stPntY) = False And MyCal.JdgPntInPoly(enPntX, enPntY) = True Then

                    ' Mirror case: the end is kept, and the start is replaced by the first
                    ' accepted crossing, with the nearness rule measured from the end point.
                    For dd1 = 0 To UBound(iLineMod)

                        '始点・終点が内外に存在する訳ではない
                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        If MyCal.JdgLineIntSec2(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                            f = 0
                            For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            stLineER3(d).stPoint.ptX = Cross(0)
                            stLineER3(d).stPoint.ptY = Cross(1)

                            Dim dst As Double = Math.Abs((enPntX - Cross(0)) ^ 2 + (enPntY - Cross(1)) ^ 2)

                            If dst < 1 And dst > 0.0001 Then
                                stLineER3(d).stPoint.ptX = stPntX
                                stLineER3(d).stPoint.ptY = stPntY
                            End If

                            Exit For

                        End If

                    Next

                    stLineER3(d).enPoint.ptX = enPntX
                    stLineER3(d).enPoint.ptY = enPntY
                    stEdgBrdr3(d).StrPnt = False
                    stEdgBrdr3(d).EndPnt = True

                    d = d + 1

                Else

                    ' Both ends are outside. ln1 is reused to count accepted crossings: the first
                    ' makes the line a single point, the second sets its end, and any further ones
                    ' are ignored. With no crossing the entry keeps whatever values it already
                    ' held, and both flags are False.
                    ln1 = 0
                    For dd1 = 0 To UBound(iLineMod)

                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        If MyCal.JdgLineIntSec2(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                            '始点・終点が建物境界線内部を通る場合

                            ln1 = ln1 + 1

                            f = 0
                            For Each o In MyCal.LineIntSec(stPntX, stPntY, enPntX, enPntY, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            If ln1 = 1 Then
                                stLineER3(d).stPoint.ptX = Cross(0)
                                stLineER3(d).stPoint.ptY = Cross(1)
                                stLineER3(d).enPoint.ptX = Cross(0)
                                stLineER3(d).enPoint.ptY = Cross(1)

                            ElseIf ln1 = 2 Then
                                stLineER3(d).enPoint.ptX = Cross(0)
                                stLineER3(d).enPoint.ptY = Cross(1)

                            End If
                        End If
                    Next

                    stEdgBrdr3(d).StrPnt = False
                    stEdgBrdr3(d).EndPnt = False

                    d = d + 1

                End If

            Next

            ' d lines were written; with d = 0 the range 0 To -1 gives an empty array.
            ReDim Preserve stLineER3(0 To d - 1)

        End If

        ln2 = UBound(stLineER3)
        For cnt = 0 To ln2
            PntX3 = stLineER3(cnt).stPoint.ptX
            PntY3 = stLineER3(cnt).stPoint.ptY
            PntX4 = stLineER3(cnt).enPoint.ptX
            PntY4 = stLineER3(cnt).enPoint.ptY
        Next

        ' The 5000 lines are clipped against iLineMod by the same four cases into stLineER5 and
        ' stEdgBrdr5, with PntX3..PntY4 holding each line's ends.
        If stLineE5 IsNot Nothing Then

            ln2 = UBound(stLineE5)

            d = 0

            For ix = 0 To ln2
                PntX3 = stLineE5(ix).stPoint.ptX
                PntY3 = stLineE5(ix).stPoint.ptY
                PntX4 = stLineE5(ix).enPoint.ptX
                PntY4 = stLineE5(ix).enPoint.ptY

                If MyCal.JdgPntInPoly(PntX3, PntY3) = True And MyCal.JdgPntInPoly(PntX4, PntY4) = True Then

                    stLineER5(d).stPoint.ptX = PntX3
                    stLineER5(d).stPoint.ptY = PntY3
                    stLineER5(d).enPoint.ptX = PntX4
                    stLineER5(d).enPoint.ptY = PntY4

                    stEdgBrdr5(d).StrPnt = True
                    stEdgBrdr5(d).EndPnt = True

                    d = d + 1

                ElseIf MyCal.JdgPntInPoly(PntX3, PntY3) = True And MyCal.JdgPntInPoly(PntX4, PntY4) = False Then

                    stLineER5(d).stPoint.ptX = PntX3
                    stLineER5(d).stPoint.ptY = PntY3

                    For dd1 = 0 To UBound(iLineMod)
                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        If MyCal.JdgLineIntSec2(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2) = True Then
                            f = 0
                            For Each o In MyCal.LineIntSec(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            stLineER5(d).enPoint.ptX = Cross(0)
                            stLineER5(d).enPoint.ptY = Cross(1)

                            ' Same nearness rule as for the 3000 lines: a crossing whose squared
                            ' distance from the start lies between 0.0001 and 1 keeps the original
                            ' end.
                            Dim dst As Double = Math.Abs((PntX3 - Cross(0)) ^ 2 + (PntY3 - Cross(1)) ^ 2)

                            If dst < 1 And dst > 0.0001 Then
                                stLineER5(d).enPoint.ptX = PntX4
                                stLineER5(d).enPoint.ptY = PntY4
                            End If

                            Exit For

                        End If
                    Next

                    stEdgBrdr5(d).StrPnt = True
                    stEdgBrdr5(d).EndPnt = False

                    d = d + 1

                ElseIf MyCal.JdgPntInPoly(PntX3, PntY3) = False And MyCal.JdgPntInPoly(PntX4, PntY4) = True Then

                    For dd1 = 0 To UBound(iLineMod)

                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        If MyCal.JdgLineIntSec2(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                            f = 0
                            For Each o In MyCal.LineIntSec(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next
                            stLineER5(d).stPoint.ptX = Cross(0)
                            stLineER5(d).stPoint.ptY = Cross(1)

                            Dim dst As Double = Math.Abs((PntX4 - Cross(0)) ^ 2 + (PntY4 - Cross(1)) ^ 2)

                            If dst < 1 And dst > 0.0001 Then
                                stLineER5(d).stPoint.ptX = PntX3
                                stLineER5(d).stPoint.ptY = PntY3
                            End If

                            Exit For

                        End If

                    Next

                    stLineER5(d).enPoint.ptX = PntX4
                    stLineER5(d).enPoint.ptY = PntY4
                    stEdgBrdr5(d).StrPnt = False
                    stEdgBrdr5(d).EndPnt = True

                    d = d + 1

                Else

                    ' Both ends outside: the first accepted crossing makes the line a point, the
                    ' second sets its end, and later crossings are ignored.
                    ln1 = 0
                    For dd1 = 0 To UBound(iLineMod)

                        stPntX2 = iLineMod(dd1).stPoint.ptX
                        stPntY2 = iLineMod(dd1).stPoint.ptY
                        enPntX2 = iLineMod(dd1).enPoint.ptX
                        enPntY2 = iLineMod(dd1).enPoint.ptY

                        '敷地外側を通る場合の設定 5ｍ
                        If MyCal.JdgLineIntSec2(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2) = True Then

                            ln1 = ln1 + 1
                            f = 0
                            For Each o In MyCal.LineIntSec(PntX3, PntY3, PntX4, PntY4, stPntX2, stPntY2, enPntX2, enPntY2)
                                Cross(f) = CDbl(o)
                                f = f + 1
                            Next

                            If ln1 = 1 Then
                                stLineER5(d).stPoint.ptX = Cross(0)
                                stLineER5(d).stPoint.ptY = Cross(1)
                                stLineER5(d).enPoint.ptX = Cross(0)
                                stLineER5(d).enPoint.ptY = Cross(1)
                            ElseIf ln1 = 2 Then
                                stLineER5(d).enPoint.ptX = Cross(0)
                                stLineER5(d).enPoint.ptY = Cross(1)
                            End If

                        End If

                    Next

                    stEdgBrdr5(d).StrPnt = False
                    stEdgBrdr5(d).EndPnt = False

                    d = d + 1

                End If

            Next

            ' stLineER5 is trimmed to the d lines written, while stEdgBrdr5 keeps its allocated
            ' size.
            ReDim Preserve stLineER5(0 To d - 1)

        End If

    End Sub


End Class
