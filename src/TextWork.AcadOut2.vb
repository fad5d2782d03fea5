' Connects to an AutoCAD session that is already running and draws planning overlays into its
' model space as lines, arcs, circles and rotated text. The geometry comes from arrays and flags
' declared outside this method. Control runs from top to bottom: it prepares the linetype, then
' runs either the setback block or the neighbour-range block, then the road widths, road centre
' lines, site area and boundary labels. The setback block either draws once or loops, calling
' ModelWork2.OffsetMake on each pass and reading the refreshed arrays back. Every segment label
' uses the same recipe: centred on the segment's midpoint, nudged sideways by 0.2 text height, and
' turned so the reading direction lies between -45 and 135 degrees. Option Strict Off allows the
' implicit conversions used here, such as a Double passed as AddText's text and KinrinDst stored
' in the Integer C.
Option Strict Off
Option Explicit On

Imports AutoCAD
Imports ClassLibraryThings

Partial Public Class TextWork

    ''' <summary>
    ''' Draws every enabled overlay into the model space of an AutoCAD instance that is already
    ''' running. The wall-setback block (SetbackFlg = 1) and the neighbour-range block (KinrinFlg =
    ''' 1) exclude each other. Road widths, road centre lines, site area and boundary labels then
    ''' follow independently, each behind its own flag. Geometry is read from the Hairetsu arrays.
    ''' In the stepped setback mode this method also writes SetBckDst.
    ''' </summary>
    Public Sub AcadOut2()

        ' Holds the COM handle to the running AutoCAD application. Every drawing call goes through
        ' its ActiveDocument.ModelSpace, so whichever drawing is active when this runs receives
        ' all the output.
        Dim objAcApp As AcadApplication = Nothing
        ' adDPoints and adDPoints2 are reusable X, Y, Z buffers for text, circle and dimension
        ' points. The Z element is only ever set to 0, so output stays in the XY plane even where
        ' a step fills only X and Y.
        Dim adDPoints(2) As Double
        Dim adDPoints2(2) As Double
        ' Start and end buffers for the segment lines themselves; each is refilled just before its
        ' AddLine call.
        Dim adLayerPnts(2) As Double
        Dim adLayerPnts2(2) As Double
        ' Pi computed as four times atan(1), used for the quadrant corrections of text angles and
        ' arc angles.
        Dim PI As Double = Math.Atan(1) * 4

        ' cntR1 walks the Kinrin array; cntC1 counts the non-origin vertices that are averaged to
        ' place the site-area label.
        Dim cntR1 As Integer, cntC1 As Integer
        ' General loop counters. Inside the neighbour-range block cnt1 and cnt2 are reused as a
        ' side flag and an OrgnLine index, and afterwards cnt1 counts corner arcs.
        Dim cnt1 As Integer, cnt2 As Integer
        ' Last indices of the two dimensions of lnLstSum.
        Dim knsU As Integer, knsO As Integer
        ' XsTn1..YeTn1 hold the current setback or neighbour segment; the unsuffixed set below
        ' holds road and boundary segments.
        Dim XsTn1 As Double, YsTn1 As Double, XeTn1 As Double, YeTn1 As Double
        Dim XsTn As Double, YsTn As Double, XeTn As Double, YeTn As Double
        ' Far end of a distance dimension, found by stepping from a segment's midpoint along its
        ' normal by the setback or neighbour distance.
        Dim XdTh As Double, YdTh As Double
        ' Endpoints of the OrgnLine segment being tested for a crossing.
        Dim Xend1 As Double, Yend1 As Double, Xend2 As Double, Yend2 As Double
        ' Segment direction components, also reused as coordinate sums when averaging vertices for
        ' the site-area label.
        Dim dX As Double, dY As Double

        ' Centre, outer end and next segment's start used to draw one corner arc of the neighbour
        ' range; the arc centres are stLineM endpoints.
        Dim CenterX As Double, OutsideX As Double, ElbowX As Double, CenterY As Double, OutsideY As Double, ElbowY As Double

        ' Text insertion point. It starts at a segment midpoint and is then moved by the placement
        ' rules, or it serves as the start of a dimension line.
        Dim TextCenterX As Double, TextCenterY As Double
        ' Text rotation in radians, handed to Rotate.
        Dim dAtanDk As Double

        ' Linetype that was active before this method ran; it is restored after the CENTER check
        ' and after the road centre lines.
        Dim adoPrevLType As Object
        ' Start and end angles in radians for AddArc, measured counterclockwise from +X and
        ' brought into the range 0 to 2π.
        Dim AngleA As Double, AngleB As Double
        Dim strText As String
        ' Reused for the midpoint of a distance dimension (X and Y), for the rounded road width,
        ' or for half a label width in the boundary labels.
        Dim dDistance As Double, dDistance2 As Double
        ' EndX3/EndX4 are the ends of the side probe; EndX5..EndX8 are the ends of the extension
        ' lines.
        Dim EndX3 As Double, EndY3 As Double, EndX4 As Double, EndY4 As Double
        Dim EndX5 As Double, EndY5 As Double, EndX6 As Double, EndY6 As Double, EndX7 As Double, EndY7 As Double, EndX8 As Double, EndY8 As Double
        ' Radius of the neighbour corner arcs. It is an Integer, so a fractional KinrinDst is
        ' rounded on assignment (1234.6 becomes 1235).
        Dim C As Integer
        ' cntlop indexes OrgnLine in the setback dimension search. cntFlg records which side
        ' matched: 0 none, 1 the NormalVectorLC side, 2 the NormalVectorRC side.
        Dim cntlop As Integer, cntFlg As Integer
        ' Site area after dividing by 1,000,000 and dropping the sign.
        Dim dAreaSumFrag As Double
        ' Length of the current boundary or corner-cut segment, printed in its label.
        Dim dLL As Double
        ' Pass counter for the stepped setback loop and index into its area history.
        Dim LoopCnt As Integer

        'CAD作成時の一度の文字サイズ補正
        iScale = 1
        siTxtTypeH = sTextH
        ' Each character is reckoned 1.3 text heights wide, and every centring offset below
        ' multiplies this by a character count. With sTextH 250 a character counts as 325, so a
        ' five-character label is estimated at 1625 and starts 812.5 before the midpoint.
        siTxtTypeW = sTextH * 1.3
        'AutoCADとの接続
        objAcApp = GetObject(, "AutoCAD.Application")

        'AutoCADを表示状態にする
        objAcApp.Visible = True

        ' Makes sure the CENTER linetype exists in the active document, because the road centre
        ' block later selects it without any error handling.
        With objAcApp

            '「中心線」に線種に変更
            adoPrevLType = .ActiveDocument.ActiveLinetype
            ' Resume Next turns a missing-linetype failure in Linetypes.Item into an Err value
            ' instead of an exception, which the next test reads.
            On Error Resume Next
            .ActiveDocument.ActiveLinetype =
                .ActiveDocument.Linetypes.Item("CENTER")
            ' A non-zero Err.Number means CENTER is not in the document yet, so it is loaded from
            ' the standard acad.lin file and selected. Err.Clear stops the earlier failure from
            ' lingering.
            If Err.Number <> 0 Then
                .ActiveDocument.Linetypes.Load("CENTER", "acad.lin")
                .ActiveDocument.ActiveLinetype =
                    .ActiveDocument.Linetypes.Item("CENTER")
                Err.Clear()
            End If
            ' Restores normal error raising, so a failing AutoCAD call later in the method throws
            ' instead of being passed over.
            On Error GoTo 0
            ' Drawing continues in the user's previous linetype; only the road centre block
            ' switches to CENTER.
            .ActiveDocument.ActiveLinetype = adoPrevLType
        End With

        'ACADに書き込み 壁面後退線

        If SetbackFlg = 1 Then
            ' Single setback: each precomputed setback segment is drawn once. The Else branch
            ' instead grows the distance step by step.
            If bSetBckRpt = False Then
                'レイヤックのオフセット処理だけでいうと
                '後退線の計算を行っている"ChckWork.LayerCheck()"を通すほどの必要性は無いが
                '片側づつの寸法をとるために通している
                knsU = lnLstSum.GetLength(0) - 1
                ' GetLength minus 1 gives the last index; an empty dimension yields -1 and its
                ' loop body never runs.
                knsO = lnLstSum.GetLength(1) - 1
                For cnt1 = 0 To knsU
                    For cnt2 = 0 To knsO
                        '抜けがある場合スルーする処理
                        If lnLstSum(cnt1, cnt2).stPoint.ptX = 0 Then Continue For

                        ' Reaching here means the start X is non-zero; a real vertex lying exactly
                        ' on X = 0 would have been treated as a gap by the test above.
                        XsTn1 = (lnLstSum(cnt1, cnt2).stPoint.ptX)
                        YsTn1 = (lnLstSum(cnt1, cnt2).stPoint.ptY)
                        XeTn1 = (lnLstSum(cnt1, cnt2).enPoint.ptX)
                        YeTn1 = (lnLstSum(cnt1, cnt2).enPoint.ptY)

                        ' Z stays 0 for every drawn segment.
                        adLayerPnts(0) = XsTn1
                        adLayerPnts(1) = YsTn1
                        adLayerPnts(2) = 0
                        adLayerPnts2(0) = XeTn1
                        adLayerPnts2(1) = YeTn1
                        adLayerPnts2(2) = 0

                        With objAcApp.ActiveDocument.ModelSpace
                            ' Each non-gap segment is drawn regardless of the label and dimension
                            ' flags below.
                            .AddLine(adLayerPnts, adLayerPnts2)
                        End With

                        ' Mode 2 labels every segment with its percentage even when
                        ' bRikauLineWrite is off.
                        If bRikauLineWrite = True Or SetBckMode = 2 Then

                            ' An all-zero segment jumps past the label to the dimension step,
                            ' where its zero length fails the 2000 test.
                            If XsTn1 = 0 And YsTn1 = 0 And XeTn1 = 0 And YeTn1 = 0 Then GoTo CopyDstncSt
                            ' Segments shorter than 2000 units get no label here, then fall through
                            ' to CopyDstncSt, whose dimension needs a length above 2000.
                            If Math.Sqrt((XeTn1 - XsTn1) ^ 2 + (YeTn1 - YsTn1) ^ 2) < 2000 Then GoTo CopyDstncSt

                            '寸法値挿入基点座標
                            dX = XeTn1 - XsTn1
                            ' dX and dY start as the segment's own direction and may be negated
                            ' below to fix the reading direction; TextCenter starts at the
                            ' midpoint.
                            dY = YeTn1 - YsTn1
                            TextCenterX = (XsTn1 + XeTn1) / 2
                            TextCenterY = (YsTn1 + YeTn1) / 2

                            ' Unit vector from start to end. The along-line shift is this vector
                            ' times half the estimated label width.
                            Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX
                            Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY

                            ' Perpendicular unit vector from NormalVectorLC, used for a 0.2
                            ' text-height nudge off the line.
                            Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX
                            Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY


                            If SetBckMode = 1 Then
                                strText = "壁面後退線"

                            ElseIf SetBckMode = 2 Then
                                ' "0.##" drops unneeded decimals, so SetBckRate 0.125 prints
                                ' "12.5" and 0.2 prints "20" before the percent suffix.
                                strText = Format(SetBckRate * 100, "0.##") & "% 後退線"
                            End If

                            ' Directions pointing down or down-left are reversed; over the four
                            ' branches the final direction lands between -45° and 135°. Example:
                            ' (0,0)→(-3000,-1000) becomes (3000,1000) and reads at about 18.4°. In
                            ' reversed cases the insertion point moves forward along the original
                            ' direction by half the label width. The reversed text then runs back
                            ' across the midpoint and stays centred, and the perpendicular nudge
                            ' changes sign with it.
                            If dX <= 0 And dY < 0 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                            ElseIf dX > 0 And dY < 0 Then
                                ' Down-right directions steeper than 45° are reversed to read
                                ' upward. Shallower ones are kept, such as (4000,-1000) at about
                                ' -14°.
                                If Math.Abs(dY / dX) > 1 Then
                                    dX = dX * -1
                                    dY = dY * -1
                                    TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2        'x
                                    TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2        'y
                                Else
                                    ' Unreversed case: the insertion point steps back half a label
                                    ' width against the direction, so text written forward from it
                                    ' is centred on the midpoint.
                                    TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                                    TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'x
                                End If
                            ElseIf dX < 0 And dY >= 0 Then
                                ' Up-left directions shallower than 45°, including exactly
                                ' leftward, are reversed to read rightward. Steeper ones such as
                                ' (-1000,3000) are kept and read at about 108°.
                                If Math.Abs(dY / dX) < 1 Then
                                    dX = dX * -1
                                    dY = dY * -1
                                    TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2
                                    TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2
                                Else
                                    TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                                    TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                                End If
                            Else
                                ' Remaining case: dX ≥ 0 and dY ≥ 0 reads correctly as it is, and
                                ' a zero-length segment also lands here.
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                            End If

                            '寸法文字回転角
                            If dX = 0 And dY = 0 Then
                                ' A zero-length direction gets no rotation.
                                dAtanDk = 0
                            ElseIf dX = 0 And dY > 0 Then
                                ' Vertical and horizontal directions are resolved directly instead
                                ' of through dY/dX.
                                dAtanDk = PI / 2
                            ElseIf dX = 0 And dY < 0 Then
                                dAtanDk = PI / 2 * -1
                            ElseIf dY = 0 And dX > 0 Then
                                dAtanDk = 0
                            ElseIf dY = 0 And dX < 0 Then
                                dAtanDk = PI
                            Else
                                ' Atan returns angles between -90° and 90°, so directions with dX
                                ' < 0 get π added below to land in the correct half-plane.
                                ' Example: dX -1000, dY 3000 gives Atan(-3) ≈ -1.249 rad, plus π ≈
                                ' 1.893 rad (108.4°).
                                dAtanDk = Math.Atan(dY / dX)

                                If dY < 0 And dX > 0 Then
                                    dAtanDk = Math.Atan(dY / dX)
                                ElseIf dY < 0 And dX < 0 Then
                                    dAtanDk = Math.Atan(dY / dX) + PI
                                ElseIf dY > 0 And dX > 0 Then
                                    dAtanDk = Math.Atan(dY / dX)
                                ElseIf dY > 0 And dX < 0 Then
                                    dAtanDk = Math.Atan(dY / dX) + PI
                                Else
                                    ' Any combination not matched above also gets π added.
                                    dAtanDk = Math.Atan(dY / dX) + PI
                                End If

                            End If

                            'AutoCAD 寸法値挿入点
                            adDPoints(0) = TextCenterX
                            adDPoints(1) = TextCenterY
                            With objAcApp.ActiveDocument.ModelSpace
                                ' AddText puts the insertion point at the given position, and
                                ' Rotate turns the text about that same point by dAtanDk radians,
                                ' so the centring computed above holds after rotation.
                                .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                            End With

                        End If

' Reached both by fall-through and by the jumps above, so a segment too short for a label still
' arrives here.
CopyDstncSt:            '壁面後退距離表記用

                        ' Draws a dimension showing SetBckDst between this setback segment and the
                        ' original boundary, on whichever side that boundary is found.
                        If bRikauDstncWrite = True Then
                            ' Strictly above 2000, so a segment exactly 2000 long gets a label but
                            ' no dimension.
                            If Math.Sqrt((XeTn1 - XsTn1) ^ 2 + (YeTn1 - YsTn1) ^ 2) > 2000 Then
                                'ACADに書込
                                TextCenterX = (XsTn1 + XeTn1) / 2
                                ' The dimension starts at the setback segment's midpoint.
                                TextCenterY = (YsTn1 + YeTn1) / 2

                                ' First candidate far end: SetBckDst along the NormalVectorLC
                                ' side.
                                XdTh = TextCenterX + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * SetBckDst
                                YdTh = TextCenterY + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * SetBckDst

                                ' A 200-unit probe, 100 each way across the candidate point along
                                ' the normal, is tested against every OrgnLine segment. A crossing
                                ' means an original boundary line lies at that distance on this
                                ' side.
                                EndX3 = XdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * 100
                                EndY3 = YdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * 100

                                EndX4 = XdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * -100
                                EndY4 = YdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * -100

                                cntFlg = 0
                                ' Every OrgnLine segment is tested; any crossing sets the flag,
                                ' and later segments never clear it.
                                For cntlop = 0 To UBound(OrgnLine, 1)
                                    Xend1 = OrgnLine(cntlop).stPoint.ptX
                                    Yend1 = OrgnLine(cntlop).stPoint.ptY
                                    Xend2 = OrgnLine(cntlop).enPoint.ptX
                                    Yend2 = OrgnLine(cntlop).enPoint.ptY
                                    If MyCal.JdgLineIntSec(EndX4, EndY4, EndX3, EndY3, Xend1, Yend1, Xend2, Yend2) = True Then cntFlg = 1
                                Next
                                ' Nothing was found on the first side, so the opposite normal from
                                ' NormalVectorRC is tried with the same distance and probe.
                                If cntFlg = 0 Then
                                    XdTh = TextCenterX + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * SetBckDst
                                    YdTh = TextCenterY + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * SetBckDst

                                    EndX3 = XdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * 100
                                    EndY3 = YdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * 100
                                    EndX4 = XdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * -100
                                    EndY4 = YdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * -100

                                    cntFlg = 0
                                    For cntlop = 0 To UBound(OrgnLine, 1)
                                        Xend1 = OrgnLine(cntlop).stPoint.ptX
                                        Yend1 = OrgnLine(cntlop).stPoint.ptY
                                        Xend2 = OrgnLine(cntlop).enPoint.ptX
                                        Yend2 = OrgnLine(cntlop).enPoint.ptY
                                        ' Flag 2 marks a match on the second side; XdTh and YdTh
                                        ' then hold the second-side point.
                                        If MyCal.JdgLineIntSec(EndX4, EndY4, EndX3, EndY3, Xend1, Yend1, Xend2, Yend2) = True Then cntFlg = 2
                                    Next
                                End If

                                ' With no match on either side, no dimension is drawn for this
                                ' segment.
                                If cntFlg >= 1 Then

                                    adDPoints(0) = TextCenterX
                                    adDPoints(1) = TextCenterY
                                    adDPoints(2) = 0

                                    ' Dimension line from the setback midpoint to the matched
                                    ' boundary point.
                                    adDPoints2(0) = XdTh
                                    adDPoints2(1) = YdTh
                                    adDPoints2(2) = 0

                                    With objAcApp.ActiveDocument.ModelSpace
                                        .AddLine(adDPoints, adDPoints2)
                                    End With

                                    ' Two extension lines, each 2000 long (1000 each way) and
                                    ' parallel to the setback segment, pass through the two ends
                                    ' of the dimension line to mark where the measurement starts
                                    ' and stops.
                                    EndX5 = XdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000
                                    EndY5 = YdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000

                                    EndX6 = XdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000 * -1
                                    EndY6 = YdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000 * -1

                                    EndX7 = TextCenterX + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000
                                    EndY7 = TextCenterY + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000
                                    EndX8 = TextCenterX + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000 * -1
                                    EndY8 = TextCenterY + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000 * -1

                                    '測定用補完線の書込
                                    adDPoints(0) = EndX5
                                    adDPoints(1) = EndY5
                                    adDPoints(2) = 0

                                    adDPoints2(0) = EndX6
                                    adDPoints2(1) = EndY6
                                    adDPoints2(2) = 0

                                    With objAcApp.ActiveDocument.ModelSpace
                                        .AddLine(adDPoints, adDPoints2)
                                    End With

                                    adDPoints(0) = EndX7
                                    adDPoints(1) = EndY7
                                    adDPoints(2) = 0

                                    adDPoints2(0) = EndX8
                                    adDPoints2(1) = EndY8
                                    adDPoints2(2) = 0

                                    With objAcApp.ActiveDocument.ModelSpace
                                        .AddLine(adDPoints, adDPoints2)
                                    End With

                                    ' Uses SetBckDst's default string form, so 4000 prints as
                                    ' "4000" with no unit, unlike the neighbour dimension.
                                    strText = SetBckDst.ToString
                                    ' The text runs along the dimension line, from the setback
                                    ' side toward the boundary, and is centred on its midpoint.
                                    dX = XdTh - TextCenterX
                                    dY = YdTh - TextCenterY
                                    dDistance = (TextCenterX + XdTh) / 2
                                    dDistance2 = (TextCenterY + YdTh) / 2

                                    ' These unit vectors come from the dimension line, not the
                                    ' setback segment, so the nudge moves the text off the
                                    ' dimension line.
                                    Dim sTx1 As Double = MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh).amtX
                                    Dim sTY1 As Double = MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh).amtY

                                    Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh)).amtX
                                    Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh)).amtY

                                    ' The shift is half of a width that counts each character at
                                    ' half of siTxtTypeW, which is a quarter of Len × siTxtTypeW.
                                    ' "4000" with a 325 character width moves 325 along the line.
                                    If dX <= 0 And dY < 0 Then
                                        dX = dX * -1
                                        dY = dY * -1
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                                    ElseIf dX > 0 And dY < 0 Then
                                        If Math.Abs(dY / dX) > 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2        'x
                                            dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2        'y
                                        Else
                                            dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                                            dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                                        End If
                                    ElseIf dX < 0 And dY >= 0 Then
                                        If Math.Abs(dY / dX) < 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                                            dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                                        Else
                                            dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                                            dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                                        End If
                                    Else
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2              'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2            'x
                                    End If


                                    '寸法文字回転角
                                    If dX = 0 And dY = 0 Then
                                        dAtanDk = 0
                                    ElseIf dX = 0 And dY > 0 Then
                                        dAtanDk = PI / 2
                                    ElseIf dX = 0 And dY < 0 Then
                                        dAtanDk = PI / 2 * -1
                                    ElseIf dY = 0 And dX > 0 Then
                                        dAtanDk = 0
                                    ElseIf dY = 0 And dX < 0 Then
                                        dAtanDk = PI
                                    Else
                                        dAtanDk = Math.Atan(dY / dX)

                                        If dY < 0 And dX > 0 Then
                                            dAtanDk = Math.Atan(dY / dX)
                                        ElseIf dY < 0 And dX < 0 Then
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        ElseIf dY > 0 And dX > 0 Then
                                            dAtanDk = Math.Atan(dY / dX)
                                        ElseIf dY > 0 And dX < 0 Then
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        Else
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        End If

                                    End If

                                    'AutoCAD 寸法値挿入点
                                    adDPoints(0) = dDistance
                                    adDPoints(1) = dDistance2

                                    With objAcApp.ActiveDocument.ModelSpace
                                        ' The distance text is drawn at the adjusted midpoint and
                                        ' turned to the dimension line's angle.
                                        .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                                    End With

                                    adDPoints(0) = TextCenterX
                                    adDPoints(1) = TextCenterY
                                    adDPoints(2) = 0

                                    With objAcApp.ActiveDocument.ModelSpace
                                        ' Small circles of radius sTextH/5 (50 when sTextH is 250)
                                        ' mark the setback end of the dimension here and the
                                        ' boundary end next.
                                        .AddCircle(adDPoints, sTextH / 5)
                                    End With

                                    adDPoints(0) = XdTh
                                    adDPoints(1) = YdTh
                                    adDPoints(2) = 0

                                    With objAcApp.ActiveDocument.ModelSpace
                                        .AddCircle(adDPoints, sTextH / 5)
                                    End With

                                End If
                            End If
                        End If

                    Next
                Next


            Else


                ' Stepped mode grows the setback distance by StbckRptDst on each pass. Each
                ' successful pass draws one ring and its distance labels, until a stop test trips.
                Dim LoopOFF As Double = 0
                LoopCnt = 0

                ' SetBckDst is reset here and left at the value of the final pass. If a test
                ' stopped the loop, that is one step beyond the last ring drawn. Example: a 500
                ' step with rings at 500, 1000 and 1500 and a stop at 2000 leaves 2000.
                SetBckDst = 0   '後退距離
                ' Area history indexed by LoopCnt; 1001 slots cover the at most 1000 passes.
                Dim sqrS(1000) As Double
                Dim sqrSum As Double

                ' Runs until a stop test sets LoopOFF or 1000 passes are done. If StbckRptDst is 0
                ' the area never changes, so the reversal test cannot trip and only the other two
                ' tests can end the loop early.
                Do While LoopOFF = 0 And LoopCnt < 1000

                    '壁面後退距離を加算
                    SetBckDst = SetBckDst + StbckRptDst
                    '後退線作成
                    ModelWork2.OffsetMake()

                    'ポリラインの面積を測定
                    sqrSum = 0
                    ' Totals SqareSum after OffsetMake. The tests and drawing below read SqareSum,
                    ' OffSqr and lnLstSum as they stand after that call, so they must correspond
                    ' to the distance just set.
                    For cnt1 = 0 To UBound(SqareSum, 1)
                        sqrSum += SqareSum(cnt1)
                    Next

                    ' Stored before the tests so that the next pass can compare against it.
                    sqrS(LoopCnt) = sqrSum
                    'オフセットエラーがある場合、中断
                    If OffSqr = 0 Then
                        ' An OffSqr of 0 is treated as a failed offset: the user is warned and the
                        ' loop ends without drawing this pass.
                        MessageBox.Show("有効な領域を算出できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        LoopOFF = 1

                        '敷地面積より小さくなったら中断
                    ElseIf AreaSum < sqrSum Then      '後退距離が有効範囲よりも広い場合
                        ' Stops once the summed offset area exceeds AreaSum; nothing is drawn for
                        ' that pass.
                        LoopOFF = 1

                        '後退線を踏み越えて逆転した時の処理
                    ElseIf LoopCnt > 0 AndAlso sqrS(LoopCnt - 1) < sqrSum Then
                        ' AndAlso keeps the first pass from reading sqrS(-1). The loop stops when
                        ' the area grows over the previous pass: 820, then 790, then 805 stops at
                        ' 805. A falling or equal area carries on.
                        LoopOFF = 1     '逆転したらループを抜ける
                    Else

                        ' 後退寸法書込処理
                        'ACADに書き込み 壁面後退寸法線 ADD 2021/12/8
                        '寸法を補完する為、後退線の計算を行っている"ChckWork.LayerCheck()"を通している
                        knsU = lnLstSum.GetLength(0) - 1
                        ' The table bounds are re-read on every pass, so a table resized between
                        ' passes is followed.
                        knsO = lnLstSum.GetLength(1) - 1
                        For cnt1 = 0 To knsU
                            For cnt2 = 0 To knsO
                                '抜けがある場合スルーする処理
                                If lnLstSum(cnt1, cnt2).stPoint.ptX = 0 Then Continue For

                                XsTn1 = (lnLstSum(cnt1, cnt2).stPoint.ptX)
                                YsTn1 = (lnLstSum(cnt1, cnt2).stPoint.ptY)
                                XeTn1 = (lnLstSum(cnt1, cnt2).enPoint.ptX)
                                YeTn1 = (lnLstSum(cnt1, cnt2).enPoint.ptY)

                                adLayerPnts(0) = XsTn1
                                adLayerPnts(1) = YsTn1
                                adLayerPnts(2) = 0
                                adLayerPnts2(0) = XeTn1
                                adLayerPnts2(1) = YeTn1
                                adLayerPnts2(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    ' Every non-gap segment is drawn on each successful pass, so
                                    ' earlier rings stay in the drawing beside the new one.
                                    .AddLine(adLayerPnts, adLayerPnts2)
                                End With

                                ' Labels here depend only on bRikauLineWrite; SetBckMode is not
                                ' consulted in this mode.
                                If bRikauLineWrite = True Then

                                    ' Continue For here skips only the label, because the segment
                                    ' is already drawn; the inner cnt2 loop moves to the next
                                    ' entry.
                                    If XsTn1 = 0 And YsTn1 = 0 And XeTn1 = 0 And YeTn1 = 0 Then Continue For
                                    If Math.Sqrt((XeTn1 - XsTn1) ^ 2 + (YeTn1 - YsTn1) ^ 2) < 2000 Then Continue For

                                    '寸法値挿入基点座標
                                    dX = XeTn1 - XsTn1
                                    dY = YeTn1 - YsTn1
                                    TextCenterX = (XsTn1 + XeTn1) / 2
                                    TextCenterY = (YsTn1 + YeTn1) / 2

                                    Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX
                                    Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY

                                    Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX
                                    Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY

                                    '寸法値挿入位置座標
                                    strText = Format(SetBckDst / 1000, "0.###") & "m"

                                    ' The label was just formatted in thousandths with "0.###" and
                                    ' an "m" suffix: SetBckDst 1500 gives "1.5m", 2250 gives
                                    ' "2.25m" and 1000 gives "1m". Its character count then drives
                                    ' the centring below.
                                    If dX <= 0 And dY < 0 Then
                                        dX = dX * -1
                                        dY = dY * -1
                                        TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                                        TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                                    ElseIf dX > 0 And dY < 0 Then
                                        If Math.Abs(dY / dX) > 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2        'x
                                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2        'y
                                        Else
                                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'x
                                        End If
                                    ElseIf dX < 0 And dY >= 0 Then
                                        If Math.Abs(dY / dX) < 1 Then
                                            dX = dX * -1
                                            dY = dY * -1
                                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                                        Else
                                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'y
                                        End If
                                    Else
                                        TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                                        TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                                    End If

                                    '寸法文字回転角
                                    If dX = 0 And dY = 0 Then
                                        dAtanDk = 0
                                    ElseIf dX = 0 And dY > 0 Then
                                        dAtanDk = PI / 2
                                    ElseIf dX = 0 And dY < 0 Then
                                        dAtanDk = PI / 2 * -1
                                    ElseIf dY = 0 And dX > 0 Then
                                        dAtanDk = 0
                                    ElseIf dY = 0 And dX < 0 Then
                                        dAtanDk = PI
                                    Else
                                        dAtanDk = Math.Atan(dY / dX)

                                        If dY < 0 And dX > 0 Then
                                            dAtanDk = Math.Atan(dY / dX)
                                        ElseIf dY < 0 And dX < 0 Then
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        ElseIf dY > 0 And dX > 0 Then
                                            dAtanDk = Math.Atan(dY / dX)
                                        ElseIf dY > 0 And dX < 0 Then
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        Else
                                            dAtanDk = Math.Atan(dY / dX) + PI
                                        End If

                                    End If

                                    'AutoCAD 寸法値挿入点
                                    adDPoints(0) = TextCenterX
                                    adDPoints(1) = TextCenterY
                                    With objAcApp.ActiveDocument.ModelSpace
                                        .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                                    End With

                                End If
                            Next
                        Next
                    End If
                    ' Counts every pass, including the one that stopped the loop.
                    LoopCnt = LoopCnt + 1

                Loop

            End If

        ElseIf KinrinFlg = 1 Then

            ' Neighbour range: draws the Kinrin segments with a fixed label and an optional
            ' distance dimension, then joins their ends with corner arcs of radius KinrinDst.
            ' Nothing here runs if Kinrin is Nothing.
            If Not Kinrin Is Nothing Then
                'レイヤックのオフセット処理だけでいうと
                '後退線の計算を行っている"ChckWork.LayerCheck()"を通すほどの必要性は無いが
                '片側づつの寸法をとるために通している

                For cntR1 = 0 To UBound(Kinrin, 1)

                    ' Kinrin is one-dimensional, unlike lnLstSum, and no gap test comes before
                    ' drawing.
                    XsTn1 = Kinrin(cntR1).stPoint.ptX
                    YsTn1 = Kinrin(cntR1).stPoint.ptY
                    XeTn1 = Kinrin(cntR1).enPoint.ptX
                    YeTn1 = Kinrin(cntR1).enPoint.ptY

                    adLayerPnts(0) = XsTn1
                    adLayerPnts(1) = YsTn1
                    adLayerPnts(2) = 0
                    adLayerPnts2(0) = XeTn1
                    adLayerPnts2(1) = YeTn1
                    adLayerPnts2(2) = 0

                    With objAcApp.ActiveDocument.ModelSpace
                        ' Drawing happens before the tests below; those tests only decide whether
                        ' the segment is labelled and dimensioned.
                        .AddLine(adLayerPnts, adLayerPnts2)
                    End With

                    If XsTn1 = 0 And YsTn1 = 0 And XeTn1 = 0 And YeTn1 = 0 Then Continue For
                    ' Segments under 2000 skip both label and dimension; Continue For moves on to
                    ' the next Kinrin entry.
                    If Math.Sqrt((XeTn1 - XsTn1) ^ 2 + (YeTn1 - YsTn1) ^ 2) < 2000 Then Continue For

                    '寸法値挿入基点座標
                    dX = XeTn1 - XsTn1
                    dY = YeTn1 - YsTn1
                    TextCenterX = (XsTn1 + XeTn1) / 2
                    TextCenterY = (YsTn1 + YeTn1) / 2

                    Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX
                    Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY

                    Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX
                    Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY

                    ' Fixed four-character label; with sTextH 250 the centring shift is 4 × 325 /
                    ' 2 = 650.
                    strText = "近隣範囲"

                    If dX <= 0 And dY < 0 Then
                        dX = dX * -1
                        dY = dY * -1
                        TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                        TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                    ElseIf dX > 0 And dY < 0 Then
                        If Math.Abs(dY / dX) > 1 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2        'x
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2        'y
                        Else
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'x
                        End If
                    ElseIf dX < 0 And dY >= 0 Then
                        If Math.Abs(dY / dX) < 1 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2
                        Else
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                        End If
                    Else
                        TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                        TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                    End If

                    '寸法文字回転角
                    If dX = 0 And dY = 0 Then
                        dAtanDk = 0
                    ElseIf dX = 0 And dY > 0 Then
                        dAtanDk = PI / 2
                    ElseIf dX = 0 And dY < 0 Then
                        dAtanDk = PI / 2 * -1
                    ElseIf dY = 0 And dX > 0 Then
                        dAtanDk = 0
                    ElseIf dY = 0 And dX < 0 Then
                        dAtanDk = PI
                    Else
                        dAtanDk = Math.Atan(dY / dX)

                        If dY < 0 And dX > 0 Then
                            dAtanDk = Math.Atan(dY / dX)
                        ElseIf dY < 0 And dX < 0 Then
                            dAtanDk = Math.Atan(dY / dX) + PI
                        ElseIf dY > 0 And dX > 0 Then
                            dAtanDk = Math.Atan(dY / dX)
                        ElseIf dY > 0 And dX < 0 Then
                            dAtanDk = Math.Atan(dY / dX) + PI
                        Else
                            dAtanDk = Math.Atan(dY / dX) + PI
                        End If

                    End If

                    'AutoCAD 寸法値挿入点
                    adDPoints(0) = TextCenterX
                    adDPoints(1) = TextCenterY
                    With objAcApp.ActiveDocument.ModelSpace
                        .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                    End With


                    '近隣距離表記用
                    If bRikauDstncWrite = True Then
                        ' Shorter segments already left the loop above, so this test only
                        ' separates out segments of exactly 2000.
                        If Math.Sqrt((XeTn1 - XsTn1) ^ 2 + (YeTn1 - YsTn1) ^ 2) > 2000 Then
                            'ACADに書込
                            TextCenterX = (XsTn1 + XeTn1) / 2
                            TextCenterY = (YsTn1 + YeTn1) / 2

                            ' First candidate point, KinrinDst away on the NormalVectorLC side.
                            XdTh = TextCenterX + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * KinrinDst
                            YdTh = TextCenterY + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * KinrinDst

                            EndX3 = XdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * 100
                            EndY3 = YdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * 100

                            EndX4 = XdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * -100
                            EndY4 = YdTh + MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * -100

                            ' cnt1 serves as the side flag here (0 none, 1 first side, 2 second
                            ' side) and cnt2 as the OrgnLine index. The outer loop runs on cntR1,
                            ' so this reuse does not disturb it.
                            cnt1 = 0
                            For cnt2 = 0 To UBound(OrgnLine, 1)
                                Xend1 = OrgnLine(cnt2).stPoint.ptX
                                Yend1 = OrgnLine(cnt2).stPoint.ptY
                                Xend2 = OrgnLine(cnt2).enPoint.ptX
                                Yend2 = OrgnLine(cnt2).enPoint.ptY
                                If MyCal.JdgLineIntSec(EndX4, EndY4, EndX3, EndY3, Xend1, Yend1, Xend2, Yend2) Then cnt1 = 1
                            Next
                            If cnt1 = 0 Then
                                ' The second side is tried only when no OrgnLine segment crossed
                                ' the first probe.
                                XdTh = TextCenterX + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * KinrinDst
                                YdTh = TextCenterY + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * KinrinDst

                                EndX3 = XdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * 100
                                EndY3 = YdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * 100
                                EndX4 = XdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtX * -100
                                EndY4 = YdTh + MyCal.NormalVectorRC(MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1)).amtY * -100

                                cnt1 = 0
                                For cnt2 = 0 To UBound(OrgnLine, 1)
                                    Xend1 = OrgnLine(cnt2).stPoint.ptX
                                    Yend1 = OrgnLine(cnt2).stPoint.ptY
                                    Xend2 = OrgnLine(cnt2).enPoint.ptX
                                    Yend2 = OrgnLine(cnt2).enPoint.ptY
                                    If MyCal.JdgLineIntSec(EndX4, EndY4, EndX3, EndY3, Xend1, Yend1, Xend2, Yend2) Then cnt1 = 2
                                Next
                            End If

                            ' The dimension is drawn only when a boundary segment was found on one
                            ' of the two sides.
                            If cnt1 >= 1 Then

                                adDPoints(0) = TextCenterX
                                adDPoints(1) = TextCenterY
                                adDPoints(2) = 0

                                adDPoints2(0) = XdTh
                                adDPoints2(1) = YdTh
                                adDPoints2(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    .AddLine(adDPoints, adDPoints2)
                                End With

                                ' Extension lines reach 1000 each way through both dimension ends,
                                ' parallel to the Kinrin segment.
                                EndX5 = XdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000
                                EndY5 = YdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000

                                EndX6 = XdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000 * -1
                                EndY6 = YdTh + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000 * -1

                                EndX7 = TextCenterX + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000
                                EndY7 = TextCenterY + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000
                                EndX8 = TextCenterX + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtX * 1000 * -1
                                EndY8 = TextCenterY + MyCal.AxisToUnitC(XsTn1, YsTn1, XeTn1, YeTn1).amtY * 1000 * -1

                                '測定用補完線の書込
                                adDPoints(0) = EndX5
                                adDPoints(1) = EndY5
                                adDPoints(2) = 0

                                adDPoints2(0) = EndX6
                                adDPoints2(1) = EndY6
                                adDPoints2(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    .AddLine(adDPoints, adDPoints2)
                                End With

                                adDPoints(0) = EndX7
                                adDPoints(1) = EndY7
                                adDPoints(2) = 0

                                adDPoints2(0) = EndX8
                                adDPoints2(1) = EndY8
                                adDPoints2(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    .AddLine(adDPoints, adDPoints2)
                                End With

                                ' Shown in thousandths with "m" in the default number form: 5000
                                ' gives "5m", 2500 gives "2.5m" and 3333 gives "3.333m".
                                strText = KinrinDst / 1000 & "m"
                                dX = XdTh - TextCenterX
                                dY = YdTh - TextCenterY
                                dDistance = (TextCenterX + XdTh) / 2
                                dDistance2 = (TextCenterY + YdTh) / 2

                                ' Reassigned, not redeclared, because these variables were
                                ' declared earlier in the same loop body; they now follow the
                                ' dimension line.
                                sTx1 = MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh).amtX
                                sTY1 = MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh).amtY

                                sXs = MyCal.NormalVectorLC(MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh)).amtX
                                sYs = MyCal.NormalVectorLC(MyCal.AxisToUnitC(TextCenterX, TextCenterY, XdTh, YdTh)).amtY

                                ' Quarter-width shift again: "2.5m" has 4 characters, so with
                                ' sTextH 250 it moves 4 × 325 / 4 = 325 along the dimension line.
                                If dX <= 0 And dY < 0 Then
                                    dX = dX * -1
                                    dY = dY * -1
                                    dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                                    dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                                ElseIf dX > 0 And dY < 0 Then
                                    If Math.Abs(dY / dX) > 1 Then
                                        dX = dX * -1
                                        dY = dY * -1
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2        'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2        'y
                                    Else
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                                    End If
                                ElseIf dX < 0 And dY >= 0 Then
                                    If Math.Abs(dY / dX) < 1 Then
                                        dX = dX * -1
                                        dY = dY * -1
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                                    Else
                                        dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                                        dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                                    End If
                                Else
                                    dDistance = dDistance + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2             'x
                                    dDistance2 = dDistance2 + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2           'x
                                End If


                                '寸法文字回転角
                                If dX = 0 And dY = 0 Then
                                    dAtanDk = 0
                                ElseIf dX = 0 And dY > 0 Then
                                    dAtanDk = PI / 2
                                ElseIf dX = 0 And dY < 0 Then
                                    dAtanDk = PI / 2 * -1
                                ElseIf dY = 0 And dX > 0 Then
                                    dAtanDk = 0
                                ElseIf dY = 0 And dX < 0 Then
                                    dAtanDk = PI
                                Else
                                    dAtanDk = Math.Atan(dY / dX)

                                    If dY < 0 And dX > 0 Then
                                        dAtanDk = Math.Atan(dY / dX)
                                    ElseIf dY < 0 And dX < 0 Then
                                        dAtanDk = Math.Atan(dY / dX) + PI
                                    ElseIf dY > 0 And dX > 0 Then
                                        dAtanDk = Math.Atan(dY / dX)
                                    ElseIf dY > 0 And dX < 0 Then
                                        dAtanDk = Math.Atan(dY / dX) + PI
                                    Else
                                        dAtanDk = Math.Atan(dY / dX) + PI
                                    End If

                                End If

                                'AutoCAD 寸法値挿入点
                                adDPoints(0) = dDistance
                                adDPoints(1) = dDistance2

                                With objAcApp.ActiveDocument.ModelSpace
                                    .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                                End With

                                adDPoints(0) = TextCenterX
                                adDPoints(1) = TextCenterY
                                adDPoints(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    ' Marker at the Kinrin midpoint end; the next circle marks the
                                    ' neighbour-side end.
                                    .AddCircle(adDPoints, sTextH / 5)
                                End With

                                adDPoints(0) = XdTh
                                adDPoints(1) = YdTh
                                adDPoints(2) = 0

                                With objAcApp.ActiveDocument.ModelSpace
                                    .AddCircle(adDPoints, sTextH / 5)
                                End With

                            End If
                        End If
                    End If

                Next

                '形状表記用

                C = KinrinDst
                ' cnt1 restarts as a count of the corner arcs drawn.
                cnt1 = 0
                ' Stops one short of the last entry because each corner pairs entry i with entry
                ' i+1; the wrap-around corner is drawn after the loop. stLineM is read at the same
                ' index, so it needs at least UBound(Kinrin) entries.
                For cntR1 = 0 To UBound(Kinrin, 1) - 1

                    ' The arc centre is the end of stLineM(i); Outside is where Kinrin(i) ends and
                    ' Elbow is where Kinrin(i+1) begins.
                    CenterX = stLineM(cntR1).enPoint.ptX
                    CenterY = stLineM(cntR1).enPoint.ptY
                    OutsideX = Kinrin(cntR1).enPoint.ptX
                    OutsideY = Kinrin(cntR1).enPoint.ptY
                    ElbowX = Kinrin(cntR1 + 1).stPoint.ptX
                    ElbowY = Kinrin(cntR1 + 1).stPoint.ptY

                    '抜けがある場合スルーする処理
                    If Math.Abs(OutsideX - ElbowX) < 0.1 And Math.Abs(OutsideY - ElbowY) < 0.1 Then
                        ' Ends within 0.1 on both axes already meet, so no arc is needed.
                        Continue For
                    ElseIf OutsideX = 0 And OutsideY = 0 Then
                        ' An end exactly at the origin counts as missing.
                        Continue For
                    ElseIf ElbowX = 0 And ElbowY = 0 Then
                        Continue For
                    End If

                    ' Outside nearly vertical from the centre (X within 0.1) gives 90° when above
                    ' and 270° when below.
                    If Math.Abs(OutsideX - CenterX) < 0.1 Then

                        If OutsideY > CenterY Then
                            AngleA = PI * 0.5
                        ElseIf OutsideY < CenterY Then
                            ' 270° written as π/2 + π.
                            AngleA = PI * 0.5 + PI
                        End If

                    ElseIf Math.Abs(OutsideY - CenterY) < 0.1 Then

                        If OutsideX > CenterX Then
                            AngleA = 0
                        ElseIf OutsideX < CenterX Then
                            AngleA = PI
                        End If

                    Else

                        ' General case: the acute angle from |Atan| is moved into its quadrant
                        ' below, giving a value from 0 to 2π. Centre (0,0) and Outside
                        ' (-1000,1000) give π/4, second quadrant, so AngleA = 3π/4 (135°).
                        AngleA = Math.Abs(Math.Atan((OutsideY - CenterY) / (OutsideX - CenterX)))

                        If OutsideX - CenterX < 0 And OutsideY - CenterY >= 0 Then

                            AngleA = PI - AngleA

                        ElseIf OutsideX - CenterX >= 0 And OutsideY - CenterY < 0 Then

                            ' Fourth quadrant is 2π minus the acute angle, so (1000,-1000) from
                            ' the centre gives 7π/4.
                            AngleA = PI * 2 - AngleA

                        ElseIf OutsideX - CenterX < 0 And OutsideY - CenterY < 0 Then

                            ' Third quadrant is the acute angle plus π.
                            AngleA = AngleA + PI

                        End If

                    End If

                    ' AngleB applies the same rules to the next segment's start.
                    If Math.Abs(ElbowX - CenterX) < 0.1 Then

                        If ElbowY > CenterY Then
                            AngleB = PI * 0.5
                        ElseIf ElbowY < CenterY Then
                            AngleB = PI * 0.5 + PI
                        End If

                    ElseIf Math.Abs(ElbowY - CenterY) < 0.1 Then

                        If ElbowX > CenterX Then
                            AngleB = 0
                        ElseIf ElbowX < CenterX Then
                            AngleB = PI
                        End If

                    Else

                        ' An Elbow at (-500,-1500) from the centre gives |Atan(3)| ≈ 1.249, third
                        ' quadrant, so AngleB ≈ 4.391 rad.
                        AngleB = Math.Abs(Math.Atan((ElbowY - CenterY) / (ElbowX - CenterX)))

                        If ElbowX - CenterX < 0 And ElbowY - CenterY >= 0 Then
                            AngleB = PI - AngleB
                        ElseIf ElbowX - CenterX >= 0 And ElbowY - CenterY < 0 Then
                            AngleB = PI * 2 - AngleB
                        ElseIf ElbowX - CenterX < 0 And ElbowY - CenterY < 0 Then
                            AngleB = AngleB + PI
                        End If

                    End If

                    'AutoCAD
                    adDPoints(0) = CenterX
                    adDPoints(1) = CenterY
                    adDPoints(2) = 0
                    With objAcApp.ActiveDocument.ModelSpace
                        ' AutoCAD draws arcs counterclockwise from the start angle to the end
                        ' angle. This one sweeps from the next segment's start round to this
                        ' segment's end; swapping AngleB and AngleA would draw the complementary
                        ' arc.
                        .AddArc(adDPoints, C, AngleB, AngleA)
                    End With
                    cnt1 = cnt1 + 1

                Next

                '図形を閉じる円弧の書込
                CenterX = stLineM(UBound(stLineM, 1)).enPoint.ptX
                ' Closing corner: the last stLineM end is the centre, and the last Kinrin end and
                ' first Kinrin start are the arc ends, which wraps the range into a closed shape.
                ' The index comes from UBound(stLineM) on its own, so the two arrays must end
                ' together for the centre to match.
                CenterY = stLineM(UBound(stLineM, 1)).enPoint.ptY
                OutsideX = Kinrin(UBound(Kinrin, 1)).enPoint.ptX
                OutsideY = Kinrin(UBound(Kinrin, 1)).enPoint.ptY
                ElbowX = Kinrin(0).stPoint.ptX
                ElbowY = Kinrin(0).stPoint.ptY

                '抜けがある場合スルーする処理
                If Math.Abs(OutsideX - ElbowX) < 0.1 And Math.Abs(OutsideY - ElbowY) < 0.1 Then
                    ' Any gap here skips only the closing arc; Zenka1 is where the road output
                    ' begins anyway.
                    GoTo Zenka1
                ElseIf OutsideX = 0 And OutsideY = 0 Then
                    GoTo Zenka1
                ElseIf ElbowX = 0 And ElbowY = 0 Then
                    GoTo Zenka1
                End If

                If Math.Abs(OutsideX - CenterX) < 0.1 Then

                    If OutsideY > CenterY Then
                        AngleA = PI * 0.5
                    ElseIf OutsideY < CenterY Then
                        AngleA = PI * 0.5 + PI
                    End If

                ElseIf Math.Abs(OutsideY - CenterY) < 0.1 Then

                    If OutsideX > CenterX Then
                        AngleA = 0
                    ElseIf OutsideX < CenterX Then
                        AngleA = PI
                    End If

                Else

                    AngleA = Math.Abs(Math.Atan((OutsideY - CenterY) / (OutsideX - CenterX)))

                    If OutsideX - CenterX < 0 And OutsideY - CenterY >= 0 Then
                        AngleA = PI - AngleA
                    ElseIf OutsideX - CenterX >= 0 And OutsideY - CenterY < 0 Then
                        AngleA = PI * 2 - AngleA
                    ElseIf OutsideX - CenterX < 0 And OutsideY - CenterY < 0 Then
                        AngleA = AngleA + PI
                    End If

                End If

                If Math.Abs(ElbowX - CenterX) < 0.1 Then

                    If ElbowY > CenterY Then
                        AngleB = PI * 0.5
                    ElseIf ElbowY < CenterY Then
                        AngleB = PI * 0.5 + PI
                    End If

                ElseIf Math.Abs(ElbowY - CenterY) < 0.1 Then

                    If ElbowX > CenterX Then
                        AngleB = 0
                    ElseIf ElbowX < CenterX Then
                        AngleB = PI
                    End If

                Else

                    AngleB = Math.Abs(Math.Atan((ElbowY - CenterY) / (ElbowX - CenterX)))

                    If ElbowX - CenterX < 0 And ElbowY - CenterY >= 0 Then
                        AngleB = PI - AngleB
                    ElseIf ElbowX - CenterX >= 0 And ElbowY - CenterY < 0 Then
                        AngleB = PI * 2 - AngleB
                    ElseIf ElbowX - CenterX < 0 And ElbowY - CenterY < 0 Then
                        AngleB = AngleB + PI
                    End If

                End If

                'AutoCAD 円弧
                adDPoints(0) = CenterX
                adDPoints(1) = CenterY
                adDPoints(2) = 0

                With objAcApp.ActiveDocument.ModelSpace
                    ' Same counterclockwise sweep as the corner arcs in the loop.
                    .AddArc(adDPoints, C, AngleB, AngleA)
                End With
                cnt1 = cnt1 + 1

            End If

        End If


' Jump target for skipping the closing arc; the remaining overlays follow whichever earlier block
' ran.
Zenka1:
        ' Road widths: draws the opposite-side road lines, then each width line with its rounded
        ' length and end markers.
        If bRoadWideWrite = True Then
            With objAcApp

                ' stRoadOppLine segments are drawn without labels.
                For cnt1 = 0 To UBound(stRoadOppLine, 1)

                    ' A start X of exactly 0 marks an unused entry.
                    If stRoadOppLine(cnt1).stPoint.ptX = 0 Then Continue For

                    XsTn = stRoadOppLine(cnt1).stPoint.ptX
                    YsTn = stRoadOppLine(cnt1).stPoint.ptY
                    XeTn = stRoadOppLine(cnt1).enPoint.ptX
                    YeTn = stRoadOppLine(cnt1).enPoint.ptY

                    adLayerPnts(0) = XsTn
                    adLayerPnts(1) = YsTn
                    adLayerPnts(2) = 0
                    adLayerPnts2(0) = XeTn
                    adLayerPnts2(1) = YeTn
                    adLayerPnts2(2) = 0

                    With .ActiveDocument.ModelSpace
                        .AddLine(adLayerPnts, adLayerPnts2)
                    End With

                Next

                For cnt1 = 0 To UBound(stRoadWideLine, 1)

                    If stRoadWideLine(cnt1).stPoint.ptX = 0 Then Continue For

                    XsTn = stRoadWideLine(cnt1).stPoint.ptX
                    YsTn = stRoadWideLine(cnt1).stPoint.ptY
                    XeTn = stRoadWideLine(cnt1).enPoint.ptX
                    YeTn = stRoadWideLine(cnt1).enPoint.ptY

                    adLayerPnts(0) = XsTn
                    adLayerPnts(1) = YsTn
                    adLayerPnts(2) = 0
                    adLayerPnts2(0) = XeTn
                    adLayerPnts2(1) = YeTn
                    adLayerPnts2(2) = 0
                    With .ActiveDocument.ModelSpace
                        .AddLine(adLayerPnts, adLayerPnts2)
                    End With


                    ' Length of the width line, rounded to a whole unit with the default
                    ' round-half-to-even rule, so 5999.5 and 6000.5 both become 6000.
                    dDistance = Math.Sqrt((XeTn - XsTn) ^ 2 + (YeTn - YsTn) ^ 2)
                    dDistance = Math.Round(dDistance, 0)

                    dX = XeTn - XsTn
                    dY = YeTn - YsTn

                    TextCenterX = (XsTn + XeTn) / 2
                    TextCenterY = (YsTn + YeTn) / 2

                    Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtX
                    Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtY

                    Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtX
                    Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtY

                    ' Centring counts the digits of the rounded length at a quarter of siTxtTypeW
                    ' each: 6000 has 4 digits, so the shift is 325 for sTextH 250.
                    If dX <= 0 And dY < 0 Then
                        dX = dX * -1
                        dY = dY * -1
                        TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                        TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                    ElseIf dX > 0 And dY < 0 Then
                        If Math.Abs(dY / dX) > 1 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2        'x
                            TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2        'y
                        Else
                            TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                            TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                        End If
                    ElseIf dX < 0 And dY >= 0 Then
                        If Math.Abs(dY / dX) < 1 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sXs * sTextH * 0.2             'x
                            TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 - sYs * sTextH * 0.2           'y
                        Else
                            TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2      'x
                            TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2       'x
                        End If
                    Else
                        TextCenterX = TextCenterX + sTx1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sXs * sTextH * 0.2
                        TextCenterY = TextCenterY + sTY1 * (Len(dDistance.ToString) * siTxtTypeW / iScale) / 2 / 2 * -1 + sYs * sTextH * 0.2
                    End If

                    '寸法文字回転角
                    If dX = 0 And dY = 0 Then
                        dAtanDk = 0
                    ElseIf dX = 0 And dY > 0 Then
                        dAtanDk = PI / 2
                    ElseIf dX = 0 And dY < 0 Then
                        dAtanDk = PI / 2 * -1
                    ElseIf dY = 0 And dX > 0 Then
                        dAtanDk = 0
                    ElseIf dY = 0 And dX < 0 Then
                        dAtanDk = PI
                    Else
                        dAtanDk = Math.Atan(dY / dX)

                        If dY < 0 And dX > 0 Then
                            dAtanDk = Math.Atan(dY / dX)
                        ElseIf dY < 0 And dX < 0 Then
                            dAtanDk = Math.Atan(dY / dX) + PI
                        ElseIf dY > 0 And dX > 0 Then
                            dAtanDk = Math.Atan(dY / dX)
                        ElseIf dY > 0 And dX < 0 Then
                            dAtanDk = Math.Atan(dY / dX) + PI
                        Else
                            dAtanDk = Math.Atan(dY / dX) + PI
                        End If

                    End If

                    'AutoCAD 寸法値挿入点
                    adDPoints(0) = TextCenterX
                    adDPoints(1) = TextCenterY

                    With .ActiveDocument.ModelSpace
                        ' Option Strict Off converts the Double dDistance to text for AddText,
                        ' which matches the digits counted above.
                        .AddText(dDistance, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                    End With

                    adDPoints(0) = XsTn
                    adDPoints(1) = YsTn
                    adDPoints(2) = 0

                    With .ActiveDocument.ModelSpace
                        ' End markers of radius sTextH/5 at both ends of the width line.
                        .AddCircle(adDPoints, sTextH / 5)
                    End With

                    adDPoints(0) = XeTn
                    adDPoints(1) = YeTn
                    adDPoints(2) = 0

                    With .ActiveDocument.ModelSpace
                        .AddCircle(adDPoints, sTextH / 5)
                    End With

                Next

            End With

        End If

        'ACADに書込 道路中心線
        If bRoadCntrWrite = True Then
            ' Skipped when no centre lines were produced.
            If Not stRoadCntr Is Nothing Then
                ' CENTER is selected below without error handling, relying on the load at the
                ' start of the method; the previous linetype is restored after the loop.
                With objAcApp
                    '「中心線」に線種に変更
                    .ActiveDocument.ActiveLinetype = .ActiveDocument.Linetypes.Item("CENTER")
                    For cnt1 = 0 To UBound(stRoadCntr, 1)

                        XsTn = (stRoadCntr(cnt1).stPoint.ptX)
                        YsTn = (stRoadCntr(cnt1).stPoint.ptY)
                        XeTn = (stRoadCntr(cnt1).enPoint.ptX)
                        YeTn = (stRoadCntr(cnt1).enPoint.ptY)

                        adLayerPnts(0) = XsTn
                        adLayerPnts(1) = YsTn
                        adLayerPnts(2) = 0
                        adLayerPnts2(0) = XeTn
                        adLayerPnts2(1) = YeTn
                        adLayerPnts2(2) = 0

                        With .ActiveDocument.ModelSpace
                            ' Each centre line takes the CENTER linetype because it is the active
                            ' linetype at this point.
                            .AddLine(adLayerPnts, adLayerPnts2)
                        End With

                        ' No minimum length here, so every non-zero centre line gets a label,
                        ' unlike the setback segments.
                        If XsTn = 0 And YsTn = 0 And XeTn = 0 And YeTn = 0 Then Continue For

                        '寸法値挿入基点座標
                        dX = XeTn - XsTn
                        dY = YeTn - YsTn
                        TextCenterX = (XsTn + XeTn) / 2
                        TextCenterY = (YsTn + YeTn) / 2

                        Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtX
                        Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtY

                        Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtX
                        Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtY

                        ' Five-character fixed label, so the centring shift is 812.5 for sTextH
                        ' 250.
                        strText = "道路中心線"

                        If dX <= 0 And dY < 0 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                        ElseIf dX > 0 And dY < 0 Then
                            If Math.Abs(dY / dX) > 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2        'x
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2        'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'x
                            End If
                        ElseIf dX < 0 And dY >= 0 Then
                            If Math.Abs(dY / dX) < 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sXs * sTextH * 0.2             'x
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 - sYs * sTextH * 0.2           'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2       'y
                            End If
                        Else
                            TextCenterX = TextCenterX + sTx1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sXs * sTextH * 0.2
                            TextCenterY = TextCenterY + sTY1 * (Len(strText.ToString) * siTxtTypeW / iScale) / 2 * -1 + sYs * sTextH * 0.2
                        End If

                        '寸法文字回転角
                        If dX = 0 And dY = 0 Then
                            dAtanDk = 0
                        ElseIf dX = 0 And dY > 0 Then
                            dAtanDk = PI / 2
                        ElseIf dX = 0 And dY < 0 Then
                            dAtanDk = PI / 2 * -1
                        ElseIf dY = 0 And dX > 0 Then
                            dAtanDk = 0
                        ElseIf dY = 0 And dX < 0 Then
                            dAtanDk = PI
                        Else
                            dAtanDk = Math.Atan(dY / dX)

                            If dY < 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY < 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            ElseIf dY > 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY > 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            Else
                                dAtanDk = Math.Atan(dY / dX) + PI
                            End If

                        End If


                        'AutoCAD 寸法値挿入点
                        adDPoints(0) = TextCenterX
                        adDPoints(1) = TextCenterY

                        With .ActiveDocument.ModelSpace
                            .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                        End With

                    Next
                    '元の線種に戻す
                    .ActiveDocument.ActiveLinetype = adoPrevLType
                End With
            End If

        End If

        '後処理
        If bSiteSumWrite = True Then
            ' The site-area label needs iLine, the site boundary ring.
            If Not iLine Is Nothing Then
                ' Math.Abs removes any sign from AreaCal, so the direction of the ring does not
                ' matter; the quotient by 1,000,000 is the printed value.
                dAreaSumFrag = Math.Abs(ChckWork.AreaCal(iLine) / 1000000)
                ' The label anchor is the mean of the segments' start points, skipping any at the
                ' origin.
                cntC1 = 0
                dX = 0
                dY = 0
                For cnt1 = 0 To UBound(iLine, 1)

                    XsTn = iLine(cnt1).stPoint.ptX
                    YsTn = iLine(cnt1).stPoint.ptY

                    If XsTn = 0 And YsTn = 0 Then Continue For

                    dX = dX + XsTn
                    dY = dY + YsTn

                    cntC1 = cntC1 + 1
                Next
                ' With no usable vertex the area label is skipped instead of dividing by zero.
                If cntC1 = 0 Then GoTo SiteP
                TextCenterX = dX / cntC1
                TextCenterY = dY / cntC1

                ' "#,##0.00" prints two decimals with thousands separators, so 1234.5 becomes
                ' "1,234.50".
                strText = "敷地面積：" & Format(dAreaSumFrag, "#,##0.00") & "㎡ "

                ' Moves left by half an estimated width: six full characters plus the number's
                ' characters at half width. "1,234.50" has 8 characters, so with sTextH 250 the
                ' shift is (6 × 325 + 8 × 162.5) / 2 = 1625.
                TextCenterX = TextCenterX - ((6 * siTxtTypeW + Len(Format(dAreaSumFrag, "#,##0.00").ToString) * siTxtTypeW / 2) / iScale / 2)

                'ADD AutoCAD 敷地面積
                adDPoints(0) = TextCenterX
                adDPoints(1) = TextCenterY
                With objAcApp.ActiveDocument.ModelSpace
                    ' The area label is horizontal, not rotated.
                    .AddText(strText, adDPoints, sTextH)
                End With

            End If
        End If


' Jump target used when the area label has no anchor.
SiteP:
        ' Boundary labels and vertex markers share one pass over iLine and then one over
        ' stSumikir.
        If bKyoukaiName = True Or bSitePntWrite = True Then

            If Not iLine Is Nothing Then

                For cnt1 = 0 To UBound(iLine, 1)

                    XsTn = iLine(cnt1).stPoint.ptX
                    YsTn = iLine(cnt1).stPoint.ptY
                    XeTn = iLine(cnt1).enPoint.ptX
                    YeTn = iLine(cnt1).enPoint.ptY

                    ' Computed for every segment but read only by the labels.
                    dLL = Math.Sqrt((XeTn - XsTn) ^ 2 + (YeTn - YsTn) ^ 2)

                    If bKyoukaiName = True Then

                        ' An all-zero segment skips its label; the marker step below still runs.
                        If XsTn = 0 And YsTn = 0 And XeTn = 0 And YeTn = 0 Then GoTo SitPDN
                        dX = XeTn - XsTn
                        dY = YeTn - YsTn

                        TextCenterX = (XsTn + XeTn) / 2
                        TextCenterY = (YsTn + YeTn) / 2
                        Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtX
                        Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtY

                        Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtX
                        Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtY

                        ' dLoadWide is indexed in step with iLine; PROPER picks the first prefix
                        ' and any other value picks the second.
                        If dLoadWide(cnt1) = BorderType.PROPER Then
                            strText = "隣地境界線 " & Format(dLL, "#,##0")
                            ' Half the estimated width: five full characters, plus the space and
                            ' digits at half width. 12345.6 formats as "12,346" (6 characters), so
                            ' with sTextH 250 this is (5 × 325 + 7 × 162.5) / 2 = 1381.25.
                            dDistance = ((5 * siTxtTypeW + (Len(Format(dLL, "#,##0").ToString) + 1) * siTxtTypeW / 2) / iScale) / 2
                        Else
                            strText = "道路境界線 " & Format(dLL, "#,##0")
                            dDistance = ((5 * siTxtTypeW + (Len(Format(dLL, "#,##0").ToString) + 1) * siTxtTypeW / 2) / iScale) / 2
                        End If

                        ' Same reading-direction rule as the other labels, using the half width
                        ' already held in dDistance.
                        If dX <= 0 And dY < 0 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2             'x
                            TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2          'y
                        ElseIf dX > 0 And dY < 0 Then
                            If Math.Abs(dY / dX) > 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2        'x
                                TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2       'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2       'x
                            End If
                        ElseIf dX < 0 And dY >= 0 Then
                            If Math.Abs(dY / dX) < 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2             'x
                                TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2          'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2       'x
                            End If
                        Else
                            TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2
                            TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2
                        End If

                        '寸法文字回転角
                        If dX = 0 And dY = 0 Then
                            dAtanDk = 0
                        ElseIf dX = 0 And dY > 0 Then
                            dAtanDk = PI / 2
                        ElseIf dX = 0 And dY < 0 Then
                            dAtanDk = PI / 2 * -1
                        ElseIf dY = 0 And dX > 0 Then
                            dAtanDk = 0
                        ElseIf dY = 0 And dX < 0 Then
                            dAtanDk = PI
                        Else
                            dAtanDk = Math.Atan(dY / dX)

                            If dY < 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY < 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            ElseIf dY > 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY > 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            Else
                                dAtanDk = Math.Atan(dY / dX) + PI
                            End If

                        End If

                        'AutoCAD 寸法値挿入点
                        adDPoints(0) = TextCenterX
                        adDPoints(1) = TextCenterY

                        With objAcApp.ActiveDocument.ModelSpace
                            .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                        End With
                    End If
' Marker step, reached even when the label was skipped.
SitPDN:
                    'AutoCAD 隅切点
                    If bSitePntWrite = True Then
                        adDPoints(0) = XsTn
                        adDPoints(1) = YsTn
                        adDPoints(2) = 0

                        With objAcApp.ActiveDocument.ModelSpace
                            ' Circle at each segment's start with radius SitePntR/2, so SitePntR
                            ' acts as the diameter.
                            .AddCircle(adDPoints, SitePntR / 2)
                        End With

                    End If
                Next
            End If

            ' stSumikir segments get a length-only label and start-point markers, in the same way
            ' as iLine.
            If Not stSumikir Is Nothing Then       '有効なレイヤーが取得できなかった場合には何もしない処理

                For cnt1 = 0 To UBound(stSumikir, 1)

                    XsTn = stSumikir(cnt1).stPoint.ptX
                    YsTn = stSumikir(cnt1).stPoint.ptY
                    XeTn = stSumikir(cnt1).enPoint.ptX
                    YeTn = stSumikir(cnt1).enPoint.ptY

                    dLL = Math.Sqrt((XeTn - XsTn) ^ 2 + (YeTn - YsTn) ^ 2)

                    If bKyoukaiName = True Then

                        ' An all-zero corner-cut segment skips its label but still reaches the
                        ' marker step.
                        If XsTn = 0 And YsTn = 0 And XeTn = 0 And YeTn = 0 Then GoTo SiTpDnk
                        dX = XeTn - XsTn
                        dY = YeTn - YsTn

                        TextCenterX = (XsTn + XeTn) / 2
                        TextCenterY = (YsTn + YeTn) / 2

                        Dim sTx1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtX
                        Dim sTY1 As Double = MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn).amtY

                        Dim sXs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtX
                        Dim sYs As Double = MyCal.NormalVectorLC(MyCal.AxisToUnitC(XsTn, YsTn, XeTn, YeTn)).amtY

                        ' Only the formatted length, rounded to whole units with separators.
                        strText = Format(dLL, "#,##0")

                        ' Half of a half-width-per-character estimate: "1,414" (5 characters)
                        ' gives 5 × 162.5 / 2 = 406.25 with sTextH 250.
                        dDistance = (Len(strText) * siTxtTypeW / 2 / iScale) / 2

                        If dX <= 0 And dY < 0 Then
                            dX = dX * -1
                            dY = dY * -1
                            TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2             'x
                            TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2          'y
                        ElseIf dX > 0 And dY < 0 Then
                            If Math.Abs(dY / dX) > 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2        'x
                                TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2       'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2       'x
                            End If
                        ElseIf dX < 0 And dY >= 0 Then
                            If Math.Abs(dY / dX) < 1 Then
                                dX = dX * -1
                                dY = dY * -1
                                TextCenterX = TextCenterX + sTx1 * dDistance - sXs * sTextH * 0.2             'x
                                TextCenterY = TextCenterY + sTY1 * dDistance - sYs * sTextH * 0.2          'y
                            Else
                                TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2      'x
                                TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2       'x
                            End If
                        Else
                            TextCenterX = TextCenterX + sTx1 * dDistance * -1 + sXs * sTextH * 0.2
                            TextCenterY = TextCenterY + sTY1 * dDistance * -1 + sYs * sTextH * 0.2
                        End If

                        '寸法文字回転角
                        If dX = 0 And dY = 0 Then
                            dAtanDk = 0
                        ElseIf dX = 0 And dY > 0 Then
                            dAtanDk = PI / 2
                        ElseIf dX = 0 And dY < 0 Then
                            dAtanDk = PI / 2 * -1
                        ElseIf dY = 0 And dX > 0 Then
                            dAtanDk = 0
                        ElseIf dY = 0 And dX < 0 Then
                            dAtanDk = PI
                        Else
                            dAtanDk = Math.Atan(dY / dX)

                            If dY < 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY < 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            ElseIf dY > 0 And dX > 0 Then
                                dAtanDk = Math.Atan(dY / dX)
                            ElseIf dY > 0 And dX < 0 Then
                                dAtanDk = Math.Atan(dY / dX) + PI
                            Else
                                dAtanDk = Math.Atan(dY / dX) + PI
                            End If

                        End If

                        'AutoCAD 寸法値挿入点
                        adDPoints(0) = TextCenterX
                        adDPoints(1) = TextCenterY

                        With objAcApp.ActiveDocument.ModelSpace
                            .AddText(strText, adDPoints, sTextH).Rotate(adDPoints, dAtanDk)
                        End With
                    End If
' Marker step for corner-cut segments, reached by fall-through or by the skip above.
SiTpDnk:
                    'AutoCAD の 隅切点
                    If bSitePntWrite = True Then

                        adDPoints(0) = XsTn
                        adDPoints(1) = YsTn
                        adDPoints(2) = 0

                        With objAcApp.ActiveDocument.ModelSpace
                            ' Same start-point marker size as for the boundary vertices.
                            .AddCircle(adDPoints, SitePntR / 2)
                        End With

                    End If
                Next


            End If
        End If

    End Sub
End Class
