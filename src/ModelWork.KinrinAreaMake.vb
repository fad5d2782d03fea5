' Builds an offset outline from the closed chain of lines in iLine and leaves the result with the
' largest area in stLineM and Kinrin. Each pass rotates iLine to start two lines further on,
' shifts every line left by KinrinDst, and trims neighbouring shifted lines where they cross. It
' then walks the lines and looks ahead for a later shifted line, a corner arc of radius KinrinDst,
' or an arc-arc crossing that the current line runs into. The lines skipped in between are
' collapsed onto that meeting point. Each pass is measured with AreaCal, and the copies with the
' largest absolute area replace stLineM and Kinrin at the end.
Option Strict Off
Option Explicit On
Imports System.Math
Imports ClassLibraryThings
Partial Public Class ModelWork
    ''' <summary>
    ''' Reads iLine, KinrinDst and MyCal, and writes stLineM, stPoly and Kinrin, none of which are
    ''' declared here, so callers see the chosen outline through stLineM and Kinrin after it
    ''' returns.
    ''' </summary>
    Sub KinrinAreaMake()
        ' Four-slot buffer that each MyCal call below fills in order from index 0, read as start
        ' x, start y, end x, end y or as two points; slots a call does not fill keep the values of
        ' the earlier call.
        Dim DXF_LNG1(3) As Double

        Dim st As Integer, c As Integer :Dim d As Integer :Dim f As Integer
        Dim SttX1 As Double, SttY1 As Double, EndtX1 As Double, EndtY1 As Double, stPtX As Double, stPtY As Double, enPtX As Double, enPtY As Double
        ' Late-bound loop variable for the helper results; Option Strict Off lets it be stored
        ' into the Double buffer without a cast.
        Dim DXF_LNG As Object

        ''始点の位置検討
        Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double
        Dim InAng, StAng, CnAng, EnAng As Double, StV As Double, CnV As Double, EnV As Double, ArcV As Double
        ' MaxArea holds the largest area found so far; starting it at 1 means an outline of area 1 or
        ' less is never kept, and if no pass beats it stLineM and Kinrin end up Nothing.
        Dim MaxArea, AreaC As Double :MaxArea = 1
        Dim Ending As Integer, Max As Integer
        ' stLn1, enLn1 and stLn2 hold the index a of the line hit by the look-ahead tests, with 0
        ' meaning no hit. Chk records which test hit (1 arc-arc, 2 arc-segment, 3 line-line, 4
        ' corner arc) and is reset for each a.
        Dim stLn1 As Integer, enLn1 As Integer, stLn2 As Integer, enLn2 As Integer, Chk As Integer
        Dim stLine() As Line, stLineMMax() As Line, KinrinMax() As Line

        ' Sized once before the passes; every pass writes all of its elements again.
        ReDim stLineM(UBound(iLine))
        If UBound(iLine) > 2 Then
            ' CInt rounds halves to even. An upper bound of 5 gives 2.5 to 2, so passes use
            ' offsets 0, 2 and 4. An upper bound of 7 gives 3.5 to 4, and offset 8 on eight lines
            ' wraps back to the order of offset 0. Chains with an upper bound of 2 or less get a
            ' single pass.
            Ending = CInt(UBound(iLine) / 2)
        Else
            Ending = 0
        End If
        ''iLineがmax　の時はループしている
        For st = 0 To Ending
            ''ループしている場所にて始点の位置の検討
            c = 0
            ' Copies iLine rotated by st * 2 places. With an upper bound of 5 and st 1, a = 0 to 3
            ' read iLine(2) to iLine(5).
            For a As Integer = 0 To UBound(iLine)
                If a + st * 2 <= UBound(iLine) Then
                    stLineM(c).stPoint.ptX = iLine(a + st * 2).stPoint.ptX
                    stLineM(c).stPoint.ptY = iLine(a + st * 2).stPoint.ptY
                    stLineM(c).enPoint.ptX = iLine(a + st * 2).enPoint.ptX
                    stLineM(c).enPoint.ptY = iLine(a + st * 2).enPoint.ptY
                    c = c + 1
                Else
                    ' Wraps to index a + st * 2 minus the line count. In the same example, a = 4
                    ' and 5 give 4 - 5 + 2 - 1 = 0 and 1.
                    stLineM(c).stPoint.ptX = iLine(a - UBound(iLine) + st * 2 - 1).stPoint.ptX
                    stLineM(c).stPoint.ptY = iLine(a - UBound(iLine) + st * 2 - 1).stPoint.ptY
                    stLineM(c).enPoint.ptX = iLine(a - UBound(iLine) + st * 2 - 1).enPoint.ptX
                    stLineM(c).enPoint.ptY = iLine(a - UBound(iLine) + st * 2 - 1).enPoint.ptY
                    c = c + 1
                End If
            Next
            ' c always ends at the line count here, so this keeps the array at the same size.
            ReDim Preserve stLineM(c - 1)

            ''2016つぶれたところの修正改行のずれ1
            Dim stLine1(UBound(stLineM) * 2 + 1) As Line

            ' stLine1 holds two copies of stLineM back to back, so the look-ahead index a below
            ' can run past the last line without wrapping.
            For a As Integer = 0 To UBound(stLineM)
                stLine1(a).stPoint.ptX = stLineM(a).stPoint.ptX
                stLine1(a).stPoint.ptY = stLineM(a).stPoint.ptY
                stLine1(a).enPoint.ptX = stLineM(a).enPoint.ptX
                stLine1(a).enPoint.ptY = stLineM(a).enPoint.ptY
            Next
            For a As Integer = UBound(stLineM) + 1 To UBound(stLineM) * 2 + 1
                stLine1(a).stPoint.ptX = stLineM(a - UBound(stLineM) - 1).stPoint.ptX
                stLine1(a).stPoint.ptY = stLineM(a - UBound(stLineM) - 1).stPoint.ptY
                stLine1(a).enPoint.ptX = stLineM(a - UBound(stLineM) - 1).enPoint.ptX
                stLine1(a).enPoint.ptY = stLineM(a - UBound(stLineM) - 1).enPoint.ptY
            Next
            ' LinetoPoly fills one stPoly entry per line. Entry a + 1 is tested at the joint of
            ' lines a and a + 1, and entry 0 at the joint of the last and first lines.
            ReDim stPoly(UBound(stLineM))
            LinetoPoly(stLineM, stPoly)

            Dim CuttingSt As Single
            ' Offset distance for the shifted lines and radius of every arc below, held as Single.
            CuttingSt = KinrinDst

            ''ここから6/28
            ReDim Kinrin(UBound(stLineM))
            ' Kinrin gets a fresh array each pass, one shifted copy per line of stLineM, in the
            ' same order.
            For a As Integer = 0 To UBound(stLineM)

                stPtX = stLineM(a).stPoint.ptX
                stPtY = stLineM(a).stPoint.ptY
                enPtX = stLineM(a).enPoint.ptX
                enPtY = stLineM(a).enPoint.ptY

                ''始点と終点をずらした角度での検討をする
                d = 0
                ' VecParaMoveLeft yields the four coordinates of the line moved left by CuttingSt;
                ' more than four values would not fit in DXF_LNG1.
                For Each DXF_LNG In MyCal.VecParaMoveLeft(stPtX, stPtY, enPtX, enPtY, CuttingSt)
                    DXF_LNG1(d) = DXF_LNG
                    d = d + 1
                Next

                ''''''''ここが怪しい
                Kinrin(a).stPoint.ptX = DXF_LNG1(0)
                Kinrin(a).stPoint.ptY = DXF_LNG1(1)
                Kinrin(a).enPoint.ptX = DXF_LNG1(2)
                Kinrin(a).enPoint.ptY = DXF_LNG1(3)
            Next

            ' Stops one short of the last line because Kinrin(a + 1) is read; the joint between
            ' the last and first lines is handled after the loop.
            For a As Integer = 0 To UBound(Kinrin) - 1
                stPtX = Kinrin(a).stPoint.ptX
                stPtY = Kinrin(a).stPoint.ptY
                enPtX = Kinrin(a).enPoint.ptX
                enPtY = Kinrin(a).enPoint.ptY

                ' Neighbouring shifted lines are only trimmed at joints whose inAngle is at least
                ' PI.
                If stPoly(a + 1).inAngle >= PI Then
                    ''ドーナツでない時
                    ''始点終点を入れ替える
                    SttX1 = Kinrin(a + 1).stPoint.ptX
                    SttY1 = Kinrin(a + 1).stPoint.ptY
                    EndtX1 = Kinrin(a + 1).enPoint.ptX
                    EndtY1 = Kinrin(a + 1).enPoint.ptY

                    d = 0
                    ' The intersection is computed before the test on the next line, and its
                    ' values are used only when that test passes.
                    For Each DXF_LNG In MyCal.LineIntSec(stPtX, stPtY, enPtX, enPtY, SttX1, SttY1, EndtX1, EndtY1)
                        DXF_LNG1(d) = DXF_LNG
                        d = d + 1
                    Next

                    If MyCal.JdgLineIntSecS(stPtX, stPtY, enPtX, enPtY, SttX1, SttY1, EndtX1, EndtY1) = True Then
                        ' The first point becomes the end of Kinrin(a) and the second point
                        ' becomes the start of Kinrin(a + 1), so both lines stop at the crossing.
                        Kinrin(a).enPoint.ptX = DXF_LNG1(0)
                        Kinrin(a).enPoint.ptY = DXF_LNG1(1)
                        Kinrin(a + 1).stPoint.ptX = DXF_LNG1(2)
                        Kinrin(a + 1).stPoint.ptY = DXF_LNG1(3)
                    End If
                End If
            Next
            ''''始点終点検討
            c = UBound(Kinrin)

            ' Same trimming for the closing joint, with the last line as the first segment and
            ' Kinrin(0) as the second, gated by stPoly(0).
            stPtX = Kinrin(UBound(Kinrin)).stPoint.ptX
            stPtY = Kinrin(UBound(Kinrin)).stPoint.ptY
            enPtX = Kinrin(UBound(Kinrin)).enPoint.ptX
            enPtY = Kinrin(UBound(Kinrin)).enPoint.ptY

            SttX1 = Kinrin(0).stPoint.ptX
            SttY1 = Kinrin(0).stPoint.ptY
            EndtX1 = Kinrin(0).enPoint.ptX
            EndtY1 = Kinrin(0).enPoint.ptY

            If stPoly(0).inAngle >= PI Then
                ''ドーナツでない時
                d = 0
                For Each DXF_LNG In MyCal.LineIntSec(stPtX, stPtY, enPtX, enPtY, SttX1, SttY1, EndtX1, EndtY1)
                    DXF_LNG1(d) = DXF_LNG
                    d = d + 1
                Next

                If MyCal.JdgLineIntSecS(stPtX, stPtY, enPtX, enPtY, SttX1, SttY1, EndtX1, EndtY1) = True Then
                    Kinrin(c).enPoint.ptX = DXF_LNG1(0)
                    Kinrin(c).enPoint.ptY = DXF_LNG1(1)
                    Kinrin(0).stPoint.ptX = DXF_LNG1(2)
                    Kinrin(0).stPoint.ptY = DXF_LNG1(3)
                End If
            End If

            ' Two back-to-back copies of the shifted lines, matching stLine1, so stLine(a - 1) and
            ' stLine(a) stay in range for a up to twice the upper bound.
            ReDim stLine(UBound(Kinrin) * 2 + 1)
            For a As Integer = 0 To UBound(Kinrin)
                stLine(a).stPoint.ptX = Kinrin(a).stPoint.ptX
                stLine(a).stPoint.ptY = Kinrin(a).stPoint.ptY
                stLine(a).enPoint.ptX = Kinrin(a).enPoint.ptX
                stLine(a).enPoint.ptY = Kinrin(a).enPoint.ptY
            Next
            For a As Integer = UBound(Kinrin) + 1 To UBound(Kinrin) * 2 + 1
                stLine(a).stPoint.ptX = Kinrin(a - UBound(Kinrin) - 1).stPoint.ptX
                stLine(a).stPoint.ptY = Kinrin(a - UBound(Kinrin) - 1).stPoint.ptY
                stLine(a).enPoint.ptX = Kinrin(a - UBound(Kinrin) - 1).enPoint.ptX
                stLine(a).enPoint.ptY = Kinrin(a - UBound(Kinrin) - 1).enPoint.ptY
            Next

            ''全ての線に対しての距離を比べる(Kinrinの線に対してstline)
            Const SegmentLngth As Double = 0.001
            ' f is the index reached by the latest hit, and Lnn values below it are skipped. Max
            ' keeps the previous f, and enLn2 shortens the next look-ahead range by how far the
            ' last hit jumped.
            f = -1
            Max = 0 : enLn2 = 0
            ' Starts at 1 because Kinrin(Lnn - 1) is read below. On the first line f is -1, so it
            ' is always processed.
            For Lnn As Integer = 1 To UBound(stLineM)
                If Lnn >= f Then
                    ''イレギュラー考慮した処理をする
                    For a As Integer = Lnn + 2 To Lnn + UBound(stLineM) - enLn2 'InjiLine 2016よくわからないけどこういった枝分かれができている
                        Chk = 0 '交わりがないチェックに使用
                        ' All points in this block are taken relative to the original start vertex
                        ' of line Lnn. stPt is the end of the previous shifted line, enPt and
                        ' Endt1 are the ends of Kinrin(Lnn), Stt1 and x2 are the ends of stLine(a
                        ' - 1), X3 and X4 are the ends of stLine(a), and x1 is original vertex a.
                        stPtX = Kinrin(Lnn - 1).enPoint.ptX - stLineM(Lnn).stPoint.ptX
                        stPtY = Kinrin(Lnn - 1).enPoint.ptY - stLineM(Lnn).stPoint.ptY
                        enPtX = Kinrin(Lnn).stPoint.ptX - stLineM(Lnn).stPoint.ptX
                        enPtY = Kinrin(Lnn).stPoint.ptY - stLineM(Lnn).stPoint.ptY
                        EndtX1 = Kinrin(Lnn).enPoint.ptX - stLineM(Lnn).stPoint.ptX
                        EndtY1 = Kinrin(Lnn).enPoint.ptY - stLineM(Lnn).stPoint.ptY
                        SttX1 = stLine(a - 1).enPoint.ptX - stLineM(Lnn).stPoint.ptX
                        SttY1 = stLine(a - 1).enPoint.ptY - stLineM(Lnn).stPoint.ptY
                        x2 = stLine(a - 1).stPoint.ptX - stLineM(Lnn).stPoint.ptX
                        y2 = stLine(a - 1).stPoint.ptY - stLineM(Lnn).stPoint.ptY
                        X3 = stLine(a).stPoint.ptX - stLineM(Lnn).stPoint.ptX
                        Y3 = stLine(a).stPoint.ptY - stLineM(Lnn).stPoint.ptY
                        x1 = stLine1(a).stPoint.ptX - stLineM(Lnn).stPoint.ptX
                        y1 = stLine1(a).stPoint.ptY - stLineM(Lnn).stPoint.ptY
                        X4 = stLine(a).enPoint.ptX - stLineM(Lnn).stPoint.ptX
                        Y4 = stLine(a).enPoint.ptY - stLineM(Lnn).stPoint.ptY
                        ' Two arcs of radius CuttingSt, one around vertex Lnn (the origin here)
                        ' and one around vertex a, can only meet when the vertices are closer than
                        ' twice the radius. For example, KinrinDst 1 and vertices 1.5 apart pass.
                        If Sqrt(x1 ^ 2 + y1 ^ 2) < CuttingSt * 2 Then
                            d = 0
                            ''場合・・・ラインとラインが交わる
                            For Each DXF_LNG In MyCal.ArcIntSec2(stPtX, stPtY, enPtX, enPtY, SttX1, SttY1, X3, Y3, CuttingSt, CuttingSt, x1, y1 * 1)
                                DXF_LNG1(d) = DXF_LNG
                                d = d + 1
                            Next
                            ' StAng and EnAng bound the arc around vertex Lnn between the two
                            ' shifted lines meeting there. CnAng and InAng bound the arc around
                            ' vertex a in the same way.
                            StAng = MyCal.SegAngfrmOrgn(0, 0, stPtX, stPtY)
                            EnAng = MyCal.SegAngfrmOrgn(0, 0, enPtX, enPtY)
                            ' Keeps the range increasing across angle zero. A start angle of 0.5
                            ' with an end angle of 6.0 becomes 6.78, giving the range 6.0 to 6.78.
                            ' The + PI * 2 copies in the tests below then catch a point reading
                            ' 0.2, since 6.48 lies inside.
                            If StAng < EnAng Then StAng = StAng + PI * 2
                            CnAng = MyCal.SegAngfrmOrgn(x1, y1, SttX1, SttY1)
                            InAng = MyCal.SegAngfrmOrgn(x1, y1, X3, Y3)
                            If CnAng < InAng Then CnAng = CnAng + PI * 2

                            StV = MyCal.SegAngfrmOrgn(0, 0, DXF_LNG1(0), DXF_LNG1(1))
                            CnV = MyCal.SegAngfrmOrgn(x1, y1, DXF_LNG1(0), DXF_LNG1(1))
                            EnV = MyCal.SegAngfrmOrgn(0, 0, DXF_LNG1(2), DXF_LNG1(3))
                            ArcV = MyCal.SegAngfrmOrgn(x1, y1, DXF_LNG1(2), DXF_LNG1(3))
                            stLn1 = 0

                            ' Arcs whose two bounding angles are judged equal have no span to
                            ' test, so the arc-arc case is skipped for them.
                            If MyCal.JdgSameAngle(EnAng, StAng) = False And MyCal.JdgSameAngle(InAng, CnAng) = False Then ''点がドーナツ内にない時
                                ' Accepts the first crossing when its angle lies inside both arcs'
                                ' ranges. It is rejected when either of its coordinates relative
                                ' to vertex Lnn is zero.
                                If ((StV >= EnAng And StV <= StAng) Or (StV + PI * 2 >= EnAng And StV + PI * 2 <= StAng)) And ((CnV >= InAng And CnV <= CnAng) Or (CnV + PI * 2 >= InAng And CnV + PI * 2 <= CnAng)) And DXF_LNG1(0) * DXF_LNG1(1) <> 0 Then
                                    stLn1 = a
                                    ''A線の始点のほうを消す。。。。。。消すのでなく交点から始点へとする
                                    Kinrin(Lnn).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(Lnn).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                    Kinrin(Lnn).enPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(Lnn).enPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY

                                    ' Every line strictly between Lnn and a is also collapsed to
                                    ' that point. Indices past the upper bound wrap, so with an
                                    ' upper bound of 7, b = 9 writes Kinrin(1).
                                    For b As Integer = Lnn + 1 To stLn1 - 1
                                        If b <= UBound(stLineM) Then ''560以外
                                            Kinrin(b).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                            Kinrin(b).enPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b).enPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                        Else '560以降
                                            Kinrin(b - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                            Kinrin(b - UBound(stLineM) - 1).enPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b - UBound(stLineM) - 1).enPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                        End If

                                    Next
                                    ''STlnnはlastで選定したline番号
                                    f = stLn1
                                    Chk = 1
                                ElseIf ((EnV >= EnAng And EnV <= StAng) Or (EnV + PI * 2 >= EnAng And EnV + PI * 2 <= StAng)) And ((ArcV >= InAng And ArcV <= CnAng) Or (ArcV + PI * 2 >= InAng And ArcV + PI * 2 <= CnAng)) And DXF_LNG1(2) * DXF_LNG1(3) <> 0 Then
                                    stLn1 = a
                                    Kinrin(Lnn).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(Lnn).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                    Kinrin(Lnn).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(Lnn).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY

                                    For b As Integer = Lnn + 1 To stLn1 - 1
                                        If b <= UBound(stLineM) Then ''560以外
                                            Kinrin(b).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                            Kinrin(b).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                        Else '560以降
                                            Kinrin(b - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                            Kinrin(b - UBound(stLineM) - 1).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                            Kinrin(b - UBound(stLineM) - 1).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                        End If
                                    Next
                                    f = stLn1
                                    Chk = 1
                                End If
                            End If
                        End If

                        ' Arc-segment case, tried only when no arc-arc hit occurred and the angle
                        ' at vertex Lnn is below PI.
                        If Chk < 1 And stPoly(Lnn).inAngle < PI Then ''小さい角度の時・・・ドーナツ内にない時
                            d = 0
                            ' Crossing of the arc around vertex Lnn (from stPt to enPt) with the
                            ' shifted line stLine(a - 1).
                            For Each DXF_LNG In MyCal.ArcSegIntSec(stPtX, stPtY, enPtX, enPtY, x2, y2, SttX1, SttY1, CuttingSt)    ''90度にとしてのArc　と　線　の交差
                                DXF_LNG1(d) = DXF_LNG
                                d = d + 1
                            Next
                            StAng = MyCal.SegAngfrmOrgn(0, 0, stPtX, stPtY)
                            EnAng = MyCal.SegAngfrmOrgn(0, 0, enPtX, enPtY)
                            If StAng < EnAng Then StAng = StAng + PI * 2
                            StV = MyCal.SegAngfrmOrgn(0, 0, DXF_LNG1(0), DXF_LNG1(1))
                            stLn1 = 0

                            ' A first point exactly at vertex Lnn is treated as no crossing.
                            If DXF_LNG1(0) <> 0 Or DXF_LNG1(1) <> 0 Then ''有効の交点が存在する時・・・ドーナツでない時
                                ' The ratio places the second result along stLine(a - 1) from its
                                ' start, and 0 to 1 means between its ends; for example start x 0,
                                ' end x 10 and point x 4 gives 0.4. When one coordinate difference
                                ' falls below SegmentLngth only the other ratio is used, so no
                                ' division by a zero difference happens.
                                If SttX1 - x2 <> 0 And SttY1 - y2 <> 0 Then ''xとyの長さがの時
                                    If ((StV >= EnAng And StV <= StAng) Or (StV + PI * 2 >= EnAng And StV + PI * 2 <= StAng)) And (DXF_LNG1(2) - x2) / (SttX1 - x2) >= 0 And (DXF_LNG1(2) - x2) / (SttX1 - x2) <= 1 And (DXF_LNG1(3) - y2) / (SttY1 - y2) >= 0 And (DXF_LNG1(3) - y2) / (SttY1 - y2) <= 1 Then
                                        stLn1 = a - 1
                                    End If
                                ElseIf SttX1 - x2 <> 0 And SttY1 - y2 < SegmentLngth Then
                                    If ((StV >= EnAng And StV <= StAng) Or (StV + PI * 2 >= EnAng And StV + PI * 2 <= StAng)) And (DXF_LNG1(2) - x2) / (SttX1 - x2) >= 0 And (DXF_LNG1(2) - x2) / (SttX1 - x2) <= 1 Then
                                        stLn1 = a - 1
                                    End If
                                ElseIf SttX1 - x2 < SegmentLngth And SttY1 - y2 <> 0 Then
                                    If ((StV >= EnAng And StV <= StAng) Or (StV + PI * 2 >= EnAng And StV + PI * 2 <= StAng)) And (DXF_LNG1(3) - y2) / (SttY1 - y2) >= 0 And (DXF_LNG1(3) - y2) / (SttY1 - y2) <= 1 Then
                                        stLn1 = a - 1
                                    End If
                                End If
                            End If
                            ' stLn1 starts at 0 and a - 1 is at least 2 here, so the test is true
                            ' only when a branch above accepted the crossing.
                            If stLn1 = a - 1 Then '交差した線が存在する
                                ' Kinrin(Lnn) is reset to run between the two returned points,
                                ' converted back from coordinates relative to vertex Lnn.
                                Kinrin(Lnn).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                Kinrin(Lnn).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                Kinrin(Lnn).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                Kinrin(Lnn).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY

                                ' The start of the hit line moves to the second point, wrapping
                                ' its index past the upper bound as in the collapse loops.
                                If stLn1 <= UBound(stLineM) Then ''560以外
                                    Kinrin(stLn1).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(stLn1).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                Else  '(560以上)
                                    Kinrin(stLn1 - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(stLn1 - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                End If

                                ' Lines between Lnn and the hit line take the same two points, so
                                ' they lie on top of Kinrin(Lnn).
                                For b As Integer = Lnn + 1 To stLn1 - 1
                                    If b <= UBound(stLineM) Then ''560以外
                                        Kinrin(b).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                        Kinrin(b).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                        Kinrin(b).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                        Kinrin(b).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                    Else '560以降
                                        Kinrin(b - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                        Kinrin(b - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                        Kinrin(b - UBound(stLineM) - 1).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                        Kinrin(b - UBound(stLineM) - 1).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY

                                    End If
                                Next
                                f = stLn1
                                Chk = 2
                            End If
                        End If

                        enLn1 = 0
                        ' And evaluates both sides, so JdgLineIntSec runs even after an earlier
                        ' hit; Chk < 1 keeps it from overriding that hit.
                        If MyCal.JdgLineIntSec(enPtX, enPtY, EndtX1, EndtY1, X3, Y3, X4, Y4) And Chk < 1 Then
                            enLn1 = a
                            d = 0
                            For Each DXF_LNG In MyCal.LineIntSec(enPtX, enPtY, EndtX1, EndtY1, X3, Y3, X4, Y4)
                                DXF_LNG1(d) = DXF_LNG
                                d = d + 1
                            Next
                            ' The first point ends Kinrin(Lnn) at its crossing with stLine(a). The
                            ' second point becomes the start of line a, and the lines in between
                            ' are collapsed onto the two points.
                            Kinrin(Lnn).enPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                            Kinrin(Lnn).enPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY

                            If enLn1 <= UBound(stLineM) Then ''560以外
                                Kinrin(enLn1).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                Kinrin(enLn1).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                            Else  '(560以上)
                                Kinrin(enLn1 - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                Kinrin(enLn1 - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                            End If

                            For b As Integer = Lnn + 1 To enLn1 - 1
                                If b <= UBound(stLineM) Then ''560以外
                                    Kinrin(b).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(b).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                    Kinrin(b).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(b).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                Else '560以降
                                    Kinrin(b - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(0) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(b - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(1) + stLineM(Lnn).stPoint.ptY
                                    Kinrin(b - UBound(stLineM) - 1).enPoint.ptX = DXF_LNG1(2) + stLineM(Lnn).stPoint.ptX
                                    Kinrin(b - UBound(stLineM) - 1).enPoint.ptY = DXF_LNG1(3) + stLineM(Lnn).stPoint.ptY
                                End If
                            Next
                            f = enLn1
                            Chk = 3
                        End If

                        ''''折れた角を検討しL動かしたline （stLine1）に対してArcを加える
                        stPtX = Kinrin(Lnn - 1).enPoint.ptX - stLine1(a).stPoint.ptX
                        stPtY = Kinrin(Lnn - 1).enPoint.ptY - stLine1(a).stPoint.ptY
                        enPtX = Kinrin(Lnn).stPoint.ptX - stLine1(a).stPoint.ptX
                        enPtY = Kinrin(Lnn).stPoint.ptY - stLine1(a).stPoint.ptY
                        EndtX1 = Kinrin(Lnn).enPoint.ptX - stLine1(a).stPoint.ptX
                        EndtY1 = Kinrin(Lnn).enPoint.ptY - stLine1(a).stPoint.ptY
                        SttX1 = stLine(a - 1).enPoint.ptX - stLine1(a).stPoint.ptX
                        SttY1 = stLine(a - 1).enPoint.ptY - stLine1(a).stPoint.ptY
                        X3 = stLine(a).stPoint.ptX - stLine1(a).stPoint.ptX
                        Y3 = stLine(a).stPoint.ptY - stLine1(a).stPoint.ptY
                        ' x1 and y1 are always zero here, so the angles below are measured around
                        ' vertex a itself.
                        x1 = stLine1(a).stPoint.ptX - stLine1(a).stPoint.ptX
                        y1 = stLine1(a).stPoint.ptY - stLine1(a).stPoint.ptY
                        X4 = stLine(a).enPoint.ptX - stLine1(a).stPoint.ptX
                        Y4 = stLine(a).enPoint.ptY - stLine1(a).stPoint.ptY

                        ''交差している場合

                        If Chk < 1 Then
                            d = 0
                            ' Crossing of the arc around vertex a, from the end of stLine(a - 1)
                            ' to the start of stLine(a), with Kinrin(Lnn). The checks read the
                            ' first point's position along Kinrin(Lnn) and the second point's
                            ' angle around vertex a.
                            For Each DXF_LNG In MyCal.ArcSegIntSec(SttX1, SttY1, X3, Y3, enPtX, enPtY, EndtX1, EndtY1, CuttingSt)
                                DXF_LNG1(d) = DXF_LNG
                                d = d + 1
                            Next
                            ''角度検討を行う
                            CnAng = MyCal.SegAngfrmOrgn(x1, y1, SttX1, SttY1)
                            InAng = MyCal.SegAngfrmOrgn(x1, y1, X3, Y3)
                            If CnAng < InAng Then CnAng = CnAng + PI * 2
                            CnV = MyCal.SegAngfrmOrgn(x1, y1, DXF_LNG1(2), DXF_LNG1(3))
                            stLn2 = 0
                            ''''終点のみに注目する
                            If DXF_LNG1(2) <> 0 Or DXF_LNG1(3) <> 0 Then ''有効の交点が存在する時
                                ' Every case with both differences nonzero takes this first
                                ' branch, so the two later branches run only when one difference
                                ' is exactly zero.
                                If EndtX1 - enPtX <> 0 And EndtY1 - enPtY <> 0 Then ''そこそこ大きいxとy
                                    If ((CnV >= InAng And CnV <= CnAng) Or (CnV + PI * 2 >= InAng And CnV + PI * 2 <= CnAng)) And (DXF_LNG1(0) - enPtX) / (EndtX1 - enPtX) >= 0 And (DXF_LNG1(0) - enPtX) / (EndtX1 - enPtX) <= 1 And (DXF_LNG1(1) - enPtY) / (EndtY1 - enPtY) >= 0 And (DXF_LNG1(1) - enPtY) / (EndtY1 - enPtY) <= 1 Then
                                        stLn2 = a
                                    End If
                                ElseIf EndtX1 - enPtX <> 0 And EndtY1 - enPtY < SegmentLngth Then
                                    If ((CnV >= InAng And CnV <= CnAng) Or (CnV + PI * 2 >= InAng And CnV + PI * 2 <= CnAng)) And (DXF_LNG1(0) - enPtX) / (EndtX1 - enPtX) >= 0 And (DXF_LNG1(0) - enPtX) / (EndtX1 - enPtX) <= 1 Then
                                        stLn2 = a
                                    End If
                                ElseIf EndtX1 - enPtX < SegmentLngth And EndtY1 - enPtY <> 0 Then
                                    If ((CnV >= InAng And CnV <= CnAng) Or (CnV + PI * 2 >= InAng And CnV + PI * 2 <= CnAng)) And (DXF_LNG1(1) - enPtY) / (EndtY1 - enPtY) >= 0 And (DXF_LNG1(1) - enPtY) / (EndtY1 - enPtY) <= 1 Then
                                        stLn2 = a
                                    End If
                                End If
                            End If
                            If stLn2 = a Then
                                ' Ends Kinrin(Lnn) at the crossing, converting back from
                                ' coordinates relative to vertex a. Unlike the other cases, the
                                ' start of line a is left where it is.
                                Kinrin(Lnn).enPoint.ptX = DXF_LNG1(0) + stLine1(a).stPoint.ptX
                                Kinrin(Lnn).enPoint.ptY = DXF_LNG1(1) + stLine1(a).stPoint.ptY

                                For b As Integer = Lnn + 1 To stLn2 - 1
                                    If b <= UBound(stLineM) Then ''560以外
                                        Kinrin(b).stPoint.ptX = DXF_LNG1(0) + stLine1(a).stPoint.ptX
                                        Kinrin(b).stPoint.ptY = DXF_LNG1(1) + stLine1(a).stPoint.ptY
                                        Kinrin(b).enPoint.ptX = DXF_LNG1(2) + stLine1(a).stPoint.ptX
                                        Kinrin(b).enPoint.ptY = DXF_LNG1(3) + stLine1(a).stPoint.ptY
                                    Else  '(560以上)
                                        Kinrin(b - UBound(stLineM) - 1).stPoint.ptX = DXF_LNG1(0) + stLine1(a).stPoint.ptX
                                        Kinrin(b - UBound(stLineM) - 1).stPoint.ptY = DXF_LNG1(1) + stLine1(a).stPoint.ptY
                                        Kinrin(b - UBound(stLineM) - 1).enPoint.ptX = DXF_LNG1(2) + stLine1(a).stPoint.ptX
                                        Kinrin(b - UBound(stLineM) - 1).enPoint.ptY = DXF_LNG1(3) + stLine1(a).stPoint.ptY
                                    End If
                                Next
                                f = stLn2
                                Chk = 4
                            End If
                        End If
                    Next

                    ' Example: a hit at Lnn 1 sets f to 4 with Max 0, giving enLn2 3 and Max 4.
                    ' Lnn 2 and 3 are then skipped, and with an upper bound of 7, Lnn 4 looks
                    ' ahead with a from 6 to 8. If f is unchanged after a line, enLn2 drops back
                    ' to 0. If f wraps past the upper bound, no later Lnn reaches it and the
                    ' remaining lines are skipped.
                    If f > Max Then
                        enLn2 = f - Lnn
                    Else
                        enLn2 = 0
                    End If

                    ''''Lnn以下が消されている

                    Max = f
                    ''''''''Lnnループ終了

                End If
            Next

            ''面積の計算
            '''''''''ここまでで縮退した短冊を作る
            AreaC = Abs(AreaCal(Kinrin))

            ' Strictly greater, so among passes with equal area the earliest one is kept.
            If AreaC > MaxArea Then
                MaxArea = AreaC
                ' The kept outline and its rotated source are copied field by field into arrays
                ' sized to this pass's line count.
                ReDim stLineMMax(UBound(stLineM))
                ReDim KinrinMax(UBound(stLineM))
                For Lnn As Integer = 0 To UBound(stLineM)
                    stLineMMax(Lnn).stPoint.ptX = stLineM(Lnn).stPoint.ptX
                    stLineMMax(Lnn).stPoint.ptY = stLineM(Lnn).stPoint.ptY
                    stLineMMax(Lnn).enPoint.ptX = stLineM(Lnn).enPoint.ptX
                    stLineMMax(Lnn).enPoint.ptY = stLineM(Lnn).enPoint.ptY

                    KinrinMax(Lnn).stPoint.ptX = Kinrin(Lnn).stPoint.ptX
                    KinrinMax(Lnn).stPoint.ptY = Kinrin(Lnn).stPoint.ptY
                    KinrinMax(Lnn).enPoint.ptX = Kinrin(Lnn).enPoint.ptX
                    KinrinMax(Lnn).enPoint.ptY = Kinrin(Lnn).enPoint.ptY
                Next

            End If

        Next

        ReDim stLineM(0)
        ReDim Kinrin(0)
        ' Replaces the outer arrays with the kept copies from the pass with the largest area.
        stLineM = stLineMMax
        Kinrin = KinrinMax

        ''縮退データをもつKinrinが作成された

    End Sub

End Class
