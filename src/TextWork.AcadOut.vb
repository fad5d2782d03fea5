Imports System.Runtime.InteropServices
Imports ClassLibraryThings
Imports System.Windows.Forms

Partial Public Class TextWork
    ''' <summary>
    ''' Draws the measurement lines (EnshowFlg 0) or the fire-spread lines (EnshowFlg 1) into model
    ''' space of the active document of an AutoCAD instance that is already running. It reads the module-level line arrays and flags, adds lines, arcs,
    ''' circles and rotated text at Z 0, and returns nothing. With no running instance, GetObject
    ''' raises an error before anything is drawn.
    ''' </summary>
    Public Sub AcadOut()
        ' Scratch values shared by every block in this method. rx, ry, tx and ty hold the current
        ' line's start and end, and each pass overwrites them, so every block loads them itself
        ' before use. textx and texty serve in turn as label anchors, as mark bases and, in the E
        ' corner passes, as a spare point.
        Dim rx, ry, tx, ty As Double
        Dim textx, texty, twx, twy As Double
        ' dx, dy and tx2, ty2 are the two ends of each short probe segment handed to
        ' JdgLineIntSec; tx2 and ty2 never hold a drawn point.
        Dim dx, dy, tx2, ty2 As Double
        Dim textnoux, textnouy As Double
        ' textx1, texty1 and tx10, ty10 are the two ends of the second, longer mark of a pair
        ' (10000, or 5000 in the EnshowFlg 1 pass). textx10 and texty10 are that mark's label
        ' anchor.
        Dim textx1, texty1, tx10, ty10, textx10, texty10 As Double
        Dim rx1, ry1, tx1, ty1 As Double
        ' rx8 to ty8 and rx9 to ty9 are the ends of the two end ticks of whichever mark is being
        ' drawn.
        Dim rx8, ry8, tx8, ty8, rx9, ry9, tx9, ty9 As Double
        Dim cenX, cenY As Double
        ' HenA and HenO are the x and y parts of the direction a label follows. They are negated
        ' when the label would read upside down, and only then turned into Ang1.
        Dim HenA, HenO As Double
        Dim unitX, unitY, normX, normY As Double
        ' Ang1 is a text rotation in radians. ArcAng1 and ArcAng2 are arc end angles in radians,
        ' measured at the centre and mapped into the range 0 to 2π.
        Dim Ang1, ArcAng1, ArcAng2 As Double
        ' arcCnt counts arcs added in the current arc pass, dist is the rounded road-width length,
        ' and divNum is the divisor that places fire-spread labels at a third or a half of a side.
        Dim arcCnt, dist, divNum As Double
        ' er3MidX and er3MidY stay Nothing unless the ER3 label pass runs; the ER5 pass tests for
        ' Nothing before indexing them.
        Dim er3MidX(), er3MidY() As Double
        ' Four times Atan(1) is π, about 3.14159.
        Dim PI As Double = Math.Atan(1) * 4
        ' j serves two purposes: it is the inner index of the stCarv loops and the probe-hit flag
        ' of the distance marks. Each use sets it before reading it.
        Dim i, j, k, sameFlg, arcFlg As Integer
        ' Radius holds a whole number; only 3000, 5000 and 10000 are ever stored in it.
        Dim Radius As Integer
        Dim res As String
        ' Typed against the AutoCAD COM interop library, so each property and method call below
        ' goes through COM to the running AutoCAD process.
        Dim acad As AutoCAD.AcadApplication
        ' A Dim with upper bound 2 gives three elements, X, Y and Z, the point form that AddText,
        ' AddLine, AddCircle and AddArc take. AcadArray is the text insertion point, AcadArray2
        ' and AcadArray3 are the start and end of each line, and PtCircle is the centre of every
        ' circle and arc.
        Dim AcadArray(2) As Double
        Dim PtCircle(2) As Double
        Dim AcadArray2(2) As Double
        Dim AcadArray3(2) As Double

        ' Text sizes are reset on every call. With iScale 1 the width estimates below work in
        ' drawing units directly, and each character is estimated at 1.3 text heights wide.
        iScale = 1
        ' siTxtTypeH feeds only the 2.5-height slide between paired marks, and siTxtTypeW feeds
        ' only the label-width estimates. sTextH itself is the text height passed to AddText.
        siTxtTypeH = sTextH
        siTxtTypeW = sTextH * 1.3

        'AutoCADのインスタンスを取得
        acad = CType(GetObject(, "AutoCAD.Application"),  _
                AutoCAD.AcadApplication)
        'AutoCADを表示
        acad.Visible = True
        ' Holds the user's active linetype so that every switch to CENTER below can be undone.
        Dim vOldLineTp

        'ﾗｲﾝﾀｲﾌﾟ名はよみ込んでいなくてもアクティブにすると設定される　はず。
        vOldLineTp = acad.ActiveDocument.ActiveLinetype
        ' Linetypes.Item raises an error when CENTER is not yet loaded in this drawing. The error
        ' is caught, the linetype is loaded from acad.lin, and it is fetched again.
        On Error Resume Next
        'ﾗｲﾝﾀｲﾌﾟ("CENTER")のｵﾌﾞｼﾞｪｸﾄをアクティブにつかう。
        acad.ActiveDocument.ActiveLinetype = acad.ActiveDocument.Linetypes.Item("CENTER")
        If Err.Number <> 0 Then
            ' Load copies the CENTER definition from acad.lin into this drawing. Because error
            ' trapping is still on, a failure here or in the second Item lookup raises nothing at
            ' this point.
            acad.ActiveDocument.Linetypes.Load("CENTER", "acad.lin")
            acad.ActiveDocument.ActiveLinetype = acad.ActiveDocument.Linetypes.Item("CENTER")
            ' Clearing Err leaves Err.Number at 0, so code that reads Err later does not see the
            ' lookup error.
            Err.Clear()
        End If
        ' Error trapping ends here so that later AutoCAD failures raise normally instead of being
        ' skipped silently.
        On Error GoTo 0

        ' The previous linetype is restored at once. This block only makes sure CENTER exists in
        ' the drawing, because later code switches to it through Linetypes.Item without any error
        ' handling.
        acad.ActiveDocument.ActiveLinetype = vOldLineTp

        ' EnshowFlg 0 draws the 5 m and 10 m offset lines with their corner arcs and labels.
        ' EnshowFlg 1 instead draws the stLineE and stLineER sets near the end.
        If EnshowFlg = 0 Then

            ' Offset lines are drawn as stored, with no empty-slot test; only the label and arc
            ' passes skip all-zero entries.
            For i = 0 To UBound(stLine5)
                rx = stLine5(i).stPoint.ptX
                ry = stLine5(i).stPoint.ptY
                tx = stLine5(i).enPoint.ptX
                ty = stLine5(i).enPoint.ptY
                ' Z is written as 0 on every pass, so every line lies in the XY plane at elevation
                ' 0.
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                ' Entities go into ModelSpace of the active document, so whichever drawing is
                ' active in AutoCAD at this moment receives them.
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

            ' The 10 m offset lines are drawn the same way, again with no empty-slot test.
            For i = 0 To UBound(stLine10)
                rx = stLine10(i).stPoint.ptX
                ry = stLine10(i).stPoint.ptY
                tx = stLine10(i).enPoint.ptX
                ty = stLine10(i).enPoint.ptY
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

        End If

        ' HeisaFlg 1 takes the deemed lines from stLineM; HeisaFlg 0 uses the stNewHassan sets
        ' further down.
        If HeisaFlg = 1 And EnshowFlg = 0 Then

            ' With bMinashiLine False the stLineM lines are not drawn here, yet the distance-mark
            ' block below still reads stLineM.
            If bMinashiLine = True Then
                ' New entities take the document's active linetype when they are created.
                ' Switching to CENTER around this loop dashes only these deemed lines, and
                ' restoring it afterwards keeps the following lines continuous.
                acad.ActiveDocument.ActiveLinetype = acad.ActiveDocument.Linetypes.Item("CENTER")

                For i = 0 To UBound(stLineM)
                    rx = stLineM(i).stPoint.ptX
                    ry = stLineM(i).stPoint.ptY
                    tx = stLineM(i).enPoint.ptX
                    ty = stLineM(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next

                ' Restored so that the distance marks and everything after them keep the user's
                ' linetype.
                acad.ActiveDocument.ActiveLinetype = vOldLineTp
            End If

        End If
        ' Distance marks built from stLineM, stLine5 and stLine10. This block does not test
        ' HeisaFlg.
        If bRikauDstncWrite = True Then
            ' Both flags must hold: the outer test gates every distance mark, and this one limits
            ' the stLineM marks to the EnshowFlg 0 layout. Each stLineM entry is probed against
            ' every stLine5 and every stLine10 line.
            If EnshowFlg = 0 Then
                For i = 0 To UBound(stLineM)
                    rx = stLineM(i).stPoint.ptX
                    ry = stLineM(i).stPoint.ptY
                    tx = stLineM(i).enPoint.ptX
                    ty = stLineM(i).enPoint.ptY

                    ' Only boundary lines longer than 10000 get distance marks; shorter ones are
                    ' passed over.
                    If Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2) > 10000 Then

                        ' The boundary midpoint is the base of both marks. The 5 m mark starts
                        ' here, and the 10 m mark starts 2.5 text heights along the boundary from
                        ' it.
                        textx = (rx + tx) / 2
                        texty = (ry + ty) / 2

                        ' twx and twy are the outer end of the 5000 mark, taken along
                        ' NormalVectorLC from the boundary midpoint.
                        twx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5000
                        twy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5000

                        ' The probe runs from 4990 to 5010 along the same normal. Crossing any
                        ' stLine5 line there means a 5 m line lies on that side within 10 of
                        ' exactly 5000, and only then is the mark drawn.
                        dx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 4990
                        dy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 4990
                        tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5010
                        ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5010
                        ' j ends as 1 if any stLine5 line crosses the probe; later crossings do
                        ' not change it.
                        j = 0
                        ' ii is declared by the For itself, so it lives only in this loop and can
                        ' be declared again by the next one.
                        For ii As Integer = 0 To UBound(stLine5)
                            rx1 = stLine5(ii).stPoint.ptX
                            ry1 = stLine5(ii).stPoint.ptY
                            tx1 = stLine5(ii).enPoint.ptX
                            ty1 = stLine5(ii).enPoint.ptY
                            If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                j = 1
                            End If
                        Next

                        ' Same probe at 9990 to 10010 against the 10 m lines; k records the result
                        ' separately from j so that both marks can be drawn.
                        dx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 9990
                        dy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 9990
                        tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 10010
                        ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 10010
                        k = 0
                        For ii As Integer = 0 To UBound(stLine10)
                            rx1 = stLine10(ii).stPoint.ptX
                            ry1 = stLine10(ii).stPoint.ptY
                            tx1 = stLine10(ii).enPoint.ptX
                            ty1 = stLine10(ii).enPoint.ptY
                            If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                k = 1
                            End If
                        Next

                        ' The probe alone decides. A boundary over 10000 long with no 5 m line
                        ' inside the window gets no 5000 mark, though it may still get a 10000
                        ' mark.
                        If j = 1 Then '1F5mと既存を衝突する時作図

                            ' Main dimension line, from the boundary midpoint straight out 5000.
                            AcadArray2(0) = textx
                            AcadArray2(1) = texty
                            AcadArray2(2) = 0
                            AcadArray3(0) = twx
                            AcadArray3(1) = twy
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' Ticks 2000 long, parallel to the boundary and centred on each end of
                            ' the mark, close off the dimension.
                            rx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            ' rx9 to ty9 is the tick through the boundary midpoint, the mark's
                            ' base, while rx8 to ty8 is the tick through its outer end.
                            rx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            AcadArray2(0) = rx8
                            AcadArray2(1) = ry8
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx8
                            AcadArray3(1) = ty8
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                            AcadArray2(0) = rx9
                            AcadArray2(1) = ry9
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx9
                            AcadArray3(1) = ty9
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' res is the mark text; its character count drives the text-width
                            ' estimate below.
                            res = "5000"

                            ' HenA and HenO form the mark's own vector, 5000 long, from base to
                            ' outer end; the label follows this direction, not the boundary's.
                            HenA = twx - textx
                            HenO = twy - texty
                            ' The label anchor starts at the middle of the dimension line, before
                            ' the width and height shifts.
                            textnoux = (textx + twx) / 2
                            textnouy = (texty + twy) / 2
                            unitX = MyCal.AxisToUnitC(textx, texty, twx, twy).amtX
                            unitY = MyCal.AxisToUnitC(textx, texty, twx, twy).amtY
                            normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtX
                            normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtY

                            ' Text should read left to right or bottom to top. When the mark
                            ' points down-left, steeply down-right (|slope| > 1) or shallowly
                            ' up-left (|slope| < 1), HenA and HenO are negated so that the angle
                            ' below comes out turned half round. unitX and normX still follow the
                            ' original direction, so the along-line and across-line shifts flip
                            ' sign together with the text.
                            If HenA <= 0 And HenO < 0 Then
                                ' Example: a mark from (0, 0) to (0, -5000) gives HenA 0 and HenO
                                ' -5000 and matches this branch. It becomes (0, 5000), so the
                                ' angle test below returns π/2 and the text reads upward.
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                ' Worked shift: the estimated text width is Len(res) * siTxtTypeW
                                ' / iScale. For "5000" with sTextH 250 that is 4 * 325 = 1300.
                                ' Dividing by 2 and again by 2 moves the start 325 along the line,
                                ' and 0.2 * sTextH lifts it 50 off the line.
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            ElseIf HenA > 0 And HenO < 0 Then
                                ' A steep down-right mark is flipped to read upward; a shallow one
                                ' keeps its direction and reads left to right.
                                If Math.Abs(HenO / HenA) > 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    ' This branch is the mirror of the flipped one: the start
                                    ' moves back a quarter of the estimated width along the mark
                                    ' and out along the normal. Example: a mark heading toward
                                    ' (3000, -1000) is shallow (|slope| 1/3), keeps its direction,
                                    ' and its text reads left to right, tilted down by about 0.322
                                    ' radians.
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            ElseIf HenA < 0 And HenO >= 0 Then
                                ' A shallow up-left mark is flipped to read left to right; a steep
                                ' one stays and reads upward.
                                If Math.Abs(HenO / HenA) < 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            Else
                                ' The remaining directions (right, up-right, straight up and zero
                                ' length) are never flipped and take the unflipped shift.
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If

                            ' This is a hand-built arctangent. The axis cases avoid dividing by
                            ' zero, and Atan + PI covers HenA < 0. The result points the same
                            ' way as Math.Atan2(HenO, HenA) but can differ from it by 2π. After
                            ' the flip above, HenA < 0 remains only for steep up-left directions.
                            If HenA = 0 And HenO = 0 Then
                                Ang1 = 0
                            ElseIf HenA = 0 And HenO > 0 Then
                                Ang1 = PI / 2
                            ElseIf HenA = 0 And HenO < 0 Then
                                Ang1 = (PI / 2) * -1
                            ElseIf HenO = 0 And HenA > 0 Then
                                Ang1 = 0
                            ElseIf HenO = 0 And HenA < 0 Then
                                Ang1 = PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA)
                                If HenO < 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO < 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                ElseIf HenO > 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO > 0 And HenA < 0 Then
                                    ' Example: HenA -3000 and HenO 4000 give Atan(-4/3) ≈ -0.927,
                                    ' and adding π turns it to about 2.214, pointing up-left.
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                End If
                            End If

                            ' The insertion point is the shifted anchor; AcadArray(2) keeps the 0
                            ' it was created with.
                            AcadArray(0) = textnoux
                            AcadArray(1) = textnouy
                            ' AddText places the text horizontally at AcadArray, then Rotate turns
                            ' it about that same point by Ang1. AcadArray(2) is never assigned, so
                            ' the text sits at Z 0.
                            acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                            PtCircle(0) = textx
                            PtCircle(1) = texty
                            PtCircle(2) = 0
                            ' Small circles of radius sTextH / 5 mark both ends of the dimension
                            ' line.
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                            PtCircle(0) = twx
                            PtCircle(1) = twy
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                        End If

                        If k = 1 Then ' 1F10mと既存を衝突する時作図

                            ' The 10 m mark is slid 2.5 text heights along the boundary from the 5
                            ' m mark so the two do not overlap (625 when sTextH is 250). It then
                            ' runs 10000 along the same normal.
                            textx1 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * siTxtTypeH / iScale * 2.5
                            texty1 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * siTxtTypeH / iScale * 2.5

                            ' tx10 and ty10 use the original boundary's normal, so the 10 m mark
                            ' runs parallel to the 5 m mark, offset along the boundary.
                            tx10 = textx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 10000
                            ty10 = texty1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 10000
                            AcadArray2(0) = textx1
                            AcadArray2(1) = texty1
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx10
                            AcadArray3(1) = ty10
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' Ticks close off the 10 m dimension, as for the 5 m mark.
                            rx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            rx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            AcadArray2(0) = rx8
                            AcadArray2(1) = ry8
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx8
                            AcadArray3(1) = ty8
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                            AcadArray2(0) = rx9
                            AcadArray2(1) = ry9
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx9
                            AcadArray3(1) = ty9
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' "10000" is five characters, so its start shifts 5 * 325 / 4 ≈ 406
                            ' when sTextH is 250.
                            res = "10000"

                            ' HenA and HenO now point 10000 along the normal. Only their direction
                            ' matters for the flip and the angle, so this label's angle matches
                            ' the 5000 label's.
                            HenA = tx10 - textx1
                            HenO = ty10 - texty1
                            textx10 = (textx1 + tx10) / 2
                            texty10 = (texty1 + ty10) / 2
                            ' unitX, unitY and normX, normY follow the 10 m mark itself, from its
                            ' slid base to its outer end, not the boundary.
                            unitX = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtX
                            unitY = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtY
                            normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtX
                            normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtY

                            ' Same flip and shift rules as for the 5000 label, applied to the 10 m
                            ' mark's own direction.
                            If HenA <= 0 And HenO < 0 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            ElseIf HenA > 0 And HenO < 0 Then
                                If Math.Abs(HenO / HenA) > 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            ElseIf HenA < 0 And HenO >= 0 Then
                                If Math.Abs(HenO / HenA) < 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            Else
                                textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If

                            ' Same arctangent rules as for the 5000 label.
                            If HenA = 0 And HenO = 0 Then
                                Ang1 = 0
                            ElseIf HenA = 0 And HenO > 0 Then
                                Ang1 = PI / 2
                            ElseIf HenA = 0 And HenO < 0 Then
                                Ang1 = (PI / 2) * -1
                            ElseIf HenO = 0 And HenA > 0 Then
                                Ang1 = 0
                            ElseIf HenO = 0 And HenA < 0 Then
                                Ang1 = PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA)
                                If HenO < 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO < 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                ElseIf HenO > 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO > 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                End If
                            End If

                            AcadArray(0) = textx10
                            AcadArray(1) = texty10
                            ' The 10 m label is inserted at its shifted anchor and turned by Ang1
                            ' about that same point.
                            acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                            ' Circles mark the 10 m mark's base, 2.5 text heights along the
                            ' boundary from the 5 m base, and its outer end.
                            PtCircle(0) = textx1
                            PtCircle(1) = texty1
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                            PtCircle(0) = tx10
                            PtCircle(1) = ty10
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                        End If

                    End If

                Next

            End If

        End If

        ' HeisaFlg 0: each stNewHassanM5, M10 and MM entry carries two lines, stLine(0) and
        ' stLine(1), drawn in separate passes. An entry must hold both lines.
        If HeisaFlg = 0 Then
            ' This block does not test EnshowFlg, so the deemed pairs are drawn in either layout.
            ' They use the linetype that was active on entry, because CENTER was switched back
            ' before this point.
            For i = 0 To UBound(stNewHassanM5) '5mみなし線
                rx = stNewHassanM5(i).stLine(0).stPoint.ptX
                ry = stNewHassanM5(i).stLine(0).stPoint.ptY
                tx = stNewHassanM5(i).stLine(0).enPoint.ptX
                ty = stNewHassanM5(i).stLine(0).enPoint.ptY
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

            ' Second line of each 5 m entry, on the same linetype as the first.
            For i = 0 To UBound(stNewHassanM5) '5mみなし線
                rx = stNewHassanM5(i).stLine(1).stPoint.ptX
                ry = stNewHassanM5(i).stLine(1).stPoint.ptY
                tx = stNewHassanM5(i).stLine(1).enPoint.ptX
                ty = stNewHassanM5(i).stLine(1).enPoint.ptY
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

            ' 10 m deemed lines, first of each pair.
            For i = 0 To UBound(stNewHassanM10) '10mみなし線
                rx = stNewHassanM10(i).stLine(0).stPoint.ptX
                ry = stNewHassanM10(i).stLine(0).stPoint.ptY
                tx = stNewHassanM10(i).stLine(0).enPoint.ptX
                ty = stNewHassanM10(i).stLine(0).enPoint.ptY
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

            ' Second line of each 10 m entry.
            For i = 0 To UBound(stNewHassanM10) '10mみなし線
                rx = stNewHassanM10(i).stLine(1).stPoint.ptX
                ry = stNewHassanM10(i).stLine(1).stPoint.ptY
                tx = stNewHassanM10(i).stLine(1).enPoint.ptX
                ty = stNewHassanM10(i).stLine(1).enPoint.ptY
                AcadArray2(0) = rx
                AcadArray2(1) = ry
                AcadArray2(2) = 0
                AcadArray3(0) = tx
                AcadArray3(1) = ty
                AcadArray3(2) = 0
                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
            Next

            ' Only the MM lines and their left and right stCarv pieces are dashed; the linetype is
            ' restored after the right-hand pieces.
            If bMinashiLine = True Then
                acad.ActiveDocument.ActiveLinetype = acad.ActiveDocument.Linetypes.Item("CENTER")
                ' The first line of each MM entry is drawn dashed.
                For i = 0 To UBound(stNewHassanMM)
                    rx = stNewHassanMM(i).stLine(0).stPoint.ptX
                    ry = stNewHassanMM(i).stLine(0).stPoint.ptY
                    tx = stNewHassanMM(i).stLine(0).enPoint.ptX
                    ty = stNewHassanMM(i).stLine(0).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next

                ' The second line of each MM entry is also drawn dashed.
                For i = 0 To UBound(stNewHassanMM)
                    rx = stNewHassanMM(i).stLine(1).stPoint.ptX
                    ry = stNewHassanMM(i).stLine(1).stPoint.ptY
                    tx = stNewHassanMM(i).stLine(1).enPoint.ptX
                    ty = stNewHassanMM(i).stLine(1).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next

                ' Each stCarv piece of the left and right deemed sets is drawn as a separate
                ' straight line while CENTER is active.
                For i = 0 To UBound(stNewHassanLM)
                    ' j is borrowed as the inner index here; the distance-mark code later resets
                    ' it to 0 before using it as a flag.
                    For j = 0 To UBound(stNewHassanLM(i).stCarv)
                        rx = stNewHassanLM(i).stCarv(j).stPoint.ptX
                        ry = stNewHassanLM(i).stCarv(j).stPoint.ptY
                        tx = stNewHassanLM(i).stCarv(j).enPoint.ptX
                        ty = stNewHassanLM(i).stCarv(j).enPoint.ptY
                        AcadArray2(0) = rx
                        AcadArray2(1) = ry
                        AcadArray2(2) = 0
                        AcadArray3(0) = tx
                        AcadArray3(1) = ty
                        AcadArray3(2) = 0
                        acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                    Next
                Next

                ' The right-hand deemed pieces are still drawn dashed.
                For i = 0 To UBound(stNewHassanRM)
                    For j = 0 To UBound(stNewHassanRM(i).stCarv)
                        rx = stNewHassanRM(i).stCarv(j).stPoint.ptX
                        ry = stNewHassanRM(i).stCarv(j).stPoint.ptY
                        tx = stNewHassanRM(i).stCarv(j).enPoint.ptX
                        ty = stNewHassanRM(i).stCarv(j).enPoint.ptY
                        AcadArray2(0) = rx
                        AcadArray2(1) = ry
                        AcadArray2(2) = 0
                        AcadArray3(0) = tx
                        AcadArray3(1) = ty
                        AcadArray3(2) = 0
                        acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                    Next
                Next

                ' Restored before the 5 m and 10 m stCarv pieces, so those stay in the user's
                ' linetype.
                acad.ActiveDocument.ActiveLinetype = vOldLineTp

            End If

            ' Left and right 5 m and 10 m stCarv pieces are drawn as straight lines in the
            ' linetype that was active on entry.
            For i = 0 To UBound(stNewHassanL5)
                ' Every stCarv piece of each left-hand 5 m entry is drawn, from index 0 through
                ' its UBound.
                For j = 0 To UBound(stNewHassanL5(i).stCarv)
                    rx = stNewHassanL5(i).stCarv(j).stPoint.ptX
                    ry = stNewHassanL5(i).stCarv(j).stPoint.ptY
                    tx = stNewHassanL5(i).stCarv(j).enPoint.ptX
                    ty = stNewHassanL5(i).stCarv(j).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            Next

            ' The right-hand 5 m pieces are drawn the same way.
            For i = 0 To UBound(stNewHassanR5)
                For j = 0 To UBound(stNewHassanR5(i).stCarv)
                    rx = stNewHassanR5(i).stCarv(j).stPoint.ptX
                    ry = stNewHassanR5(i).stCarv(j).stPoint.ptY
                    tx = stNewHassanR5(i).stCarv(j).enPoint.ptX
                    ty = stNewHassanR5(i).stCarv(j).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            Next

            ' The left-hand 10 m pieces are drawn the same way.
            For i = 0 To UBound(stNewHassanL10)
                For j = 0 To UBound(stNewHassanL10(i).stCarv)
                    rx = stNewHassanL10(i).stCarv(j).stPoint.ptX
                    ry = stNewHassanL10(i).stCarv(j).stPoint.ptY
                    tx = stNewHassanL10(i).stCarv(j).enPoint.ptX
                    ty = stNewHassanL10(i).stCarv(j).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            Next

            ' The right-hand 10 m pieces are drawn the same way.
            For i = 0 To UBound(stNewHassanR10)
                For j = 0 To UBound(stNewHassanR10(i).stCarv)
                    rx = stNewHassanR10(i).stCarv(j).stPoint.ptX
                    ry = stNewHassanR10(i).stCarv(j).stPoint.ptY
                    tx = stNewHassanR10(i).stCarv(j).enPoint.ptX
                    ty = stNewHassanR10(i).stCarv(j).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            Next

            ' Bridges the gap from the start of stLine(0) to the first left-hand stCarv piece, but
            ' only when the two ends are more than 10 and less than 1500 apart. Closer ends count
            ' as joined, and farther ones are left open. stNewHassanL5 must have an entry for
            ' every index of stNewHassanM5.
            For i = 0 To UBound(stNewHassanM5)
                rx = stNewHassanM5(i).stLine(0).stPoint.ptX
                ry = stNewHassanM5(i).stLine(0).stPoint.ptY
                tx = stNewHassanL5(i).stCarv(0).stPoint.ptX
                ty = stNewHassanL5(i).stCarv(0).stPoint.ptY
                ' Example: ends 800 apart get a bridge line; ends 5 apart or 2000 apart get none.
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' Same bridge from the end of stLine(0) to the start of the first right-hand stCarv
            ' piece; stNewHassanR5 must be index-parallel with stNewHassanM5.
            For i = 0 To UBound(stNewHassanM5)
                rx = stNewHassanM5(i).stLine(0).enPoint.ptX
                ry = stNewHassanM5(i).stLine(0).enPoint.ptY
                tx = stNewHassanR5(i).stCarv(0).stPoint.ptX
                ty = stNewHassanR5(i).stCarv(0).stPoint.ptY
                ' This bridge and the next one both end at stNewHassanR5(i).stCarv(0).stPoint, so
                ' up to two bridges can meet there.
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' The end of stLine(1) is bridged to the same right-hand point as the end of
            ' stLine(0). The start of stLine(1) gets no bridge.
            For i = 0 To UBound(stNewHassanM5)
                rx = stNewHassanM5(i).stLine(1).enPoint.ptX
                ry = stNewHassanM5(i).stLine(1).enPoint.ptY
                tx = stNewHassanR5(i).stCarv(0).stPoint.ptX
                ty = stNewHassanR5(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' 10 m counterpart of the left-hand bridge, with the same 10 and 1500 limits;
            ' stNewHassanL10 must be index-parallel with stNewHassanM10.
            For i = 0 To UBound(stNewHassanM10)
                rx = stNewHassanM10(i).stLine(0).stPoint.ptX
                ry = stNewHassanM10(i).stLine(0).stPoint.ptY
                tx = stNewHassanL10(i).stCarv(0).stPoint.ptX
                ty = stNewHassanL10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' 10 m counterpart of the right-hand bridge from the end of stLine(0).
            For i = 0 To UBound(stNewHassanM10)
                rx = stNewHassanM10(i).stLine(0).enPoint.ptX
                ry = stNewHassanM10(i).stLine(0).enPoint.ptY
                tx = stNewHassanR10(i).stCarv(0).stPoint.ptX
                ty = stNewHassanR10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' 10 m counterpart of the bridge from the end of stLine(1).
            For i = 0 To UBound(stNewHassanM10)
                rx = stNewHassanM10(i).stLine(1).enPoint.ptX
                ry = stNewHassanM10(i).stLine(1).enPoint.ptY
                tx = stNewHassanR10(i).stCarv(0).stPoint.ptX
                ty = stNewHassanR10(i).stCarv(0).stPoint.ptY
                If Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) < 1500 And Math.Sqrt((rx - tx) ^ 2 + (ry - ty) ^ 2) > 10 Then
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            ' Distance marks for HeisaFlg 0 layouts. Each MM line is tested only against the M5
            ' and M10 lines with the same index i.
            If bRikauDstncWrite = True Then

                For i = 0 To UBound(stNewHassanMM)
                    ' An entry whose stLine(0) starts at X 0 is treated as empty. stNewHassanM5
                    ' and M10 must be index-parallel with stNewHassanMM.
                    If stNewHassanMM(i).stLine(0).stPoint.ptX <> 0 Then
                        rx = stNewHassanMM(i).stLine(0).stPoint.ptX
                        ry = stNewHassanMM(i).stLine(0).stPoint.ptY
                        tx = stNewHassanMM(i).stLine(0).enPoint.ptX
                        ty = stNewHassanMM(i).stLine(0).enPoint.ptY

                        textx = (rx + tx) / 2
                        texty = (ry + ty) / 2

                        ' Same 4990 to 5010 probe as the stLineM block, but checked only
                        ' against the two lines of stNewHassanM5(i), and with no minimum length on
                        ' the MM line.
                        dx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 4990
                        dy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 4990
                        tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5010
                        ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5010
                        j = 0
                        rx1 = stNewHassanM5(i).stLine(0).stPoint.ptX
                        ry1 = stNewHassanM5(i).stLine(0).stPoint.ptY
                        tx1 = stNewHassanM5(i).stLine(0).enPoint.ptX
                        ty1 = stNewHassanM5(i).stLine(0).enPoint.ptY
                        If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                            j = 1
                        End If

                        rx1 = stNewHassanM5(i).stLine(1).stPoint.ptX
                        ry1 = stNewHassanM5(i).stLine(1).stPoint.ptY
                        tx1 = stNewHassanM5(i).stLine(1).enPoint.ptX
                        ty1 = stNewHassanM5(i).stLine(1).enPoint.ptY
                        If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                            j = 1
                        End If

                        ' A crossing by either line of the pair is enough to set j.
                        If j = 1 Then 'みなし境界線5mと既存を衝突する時作図

                            ' The mark's outer end is computed only once the probe has hit.
                            twx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5000
                            twy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5000

                            AcadArray2(0) = textx
                            AcadArray2(1) = texty
                            AcadArray2(2) = 0
                            AcadArray3(0) = twx
                            AcadArray3(1) = twy
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' Ticks 2000 long at both ends, parallel to the MM line.
                            rx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            rx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            AcadArray2(0) = rx8
                            AcadArray2(1) = ry8
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx8
                            AcadArray3(1) = ty8
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                            AcadArray2(0) = rx9
                            AcadArray2(1) = ry9
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx9
                            AcadArray3(1) = ty9
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            ' res is shared by every label, so it is set again before each use.
                            res = "5000"

                            ' HenA and HenO follow the mark from the MM midpoint out to its 5000
                            ' end.
                            HenA = twx - textx
                            HenO = twy - texty
                            textnoux = (textx + twx) / 2
                            textnouy = (texty + twy) / 2
                            unitX = MyCal.AxisToUnitC(textx, texty, twx, twy).amtX
                            unitY = MyCal.AxisToUnitC(textx, texty, twx, twy).amtY
                            normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtX
                            normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtY

                            ' Same flip and shift rules as for the stLineM labels.
                            If HenA <= 0 And HenO < 0 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            ElseIf HenA > 0 And HenO < 0 Then
                                If Math.Abs(HenO / HenA) > 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            ElseIf HenA < 0 And HenO >= 0 Then
                                If Math.Abs(HenO / HenA) < 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            Else
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If

                            ' Same arctangent rules as above.
                            If HenA = 0 And HenO = 0 Then
                                Ang1 = 0
                            ElseIf HenA = 0 And HenO > 0 Then
                                Ang1 = PI / 2
                            ElseIf HenA = 0 And HenO < 0 Then
                                Ang1 = (PI / 2) * -1
                            ElseIf HenO = 0 And HenA > 0 Then
                                Ang1 = 0
                            ElseIf HenO = 0 And HenA < 0 Then
                                Ang1 = PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA)
                                If HenO < 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO < 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                ElseIf HenO > 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO > 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                End If
                            End If

                            AcadArray(0) = textnoux
                            AcadArray(1) = textnouy
                            acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                            PtCircle(0) = textx
                            PtCircle(1) = texty
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                            PtCircle(0) = twx
                            PtCircle(1) = twy
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                        End If

                        ' Probe window for the 10 m lines of the same entry.
                        dx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 9990
                        dy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 9990
                        tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 10010
                        ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 10010
                        ' j is reused for the 10 m test because the 5 m result is no longer
                        ' needed.
                        j = 0
                        rx1 = stNewHassanM10(i).stLine(0).stPoint.ptX
                        ry1 = stNewHassanM10(i).stLine(0).stPoint.ptY
                        tx1 = stNewHassanM10(i).stLine(0).enPoint.ptX
                        ty1 = stNewHassanM10(i).stLine(0).enPoint.ptY
                        If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                            j = 1
                        End If

                        rx1 = stNewHassanM10(i).stLine(1).stPoint.ptX
                        ry1 = stNewHassanM10(i).stLine(1).stPoint.ptY
                        tx1 = stNewHassanM10(i).stLine(1).enPoint.ptX
                        ty1 = stNewHassanM10(i).stLine(1).enPoint.ptY
                        If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                            j = 1
                        End If

                        ' The 10 m mark is decided independently of the 5 m result, so one MM line
                        ' can carry either mark, both or neither.
                        If j = 1 Then 'みなし境界線10mと既存を衝突する時作図

                            ' The 10 m mark is slid 2.5 text heights along the MM line so that it
                            ' clears the 5 m mark.
                            textx1 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * siTxtTypeH / iScale * 2.5
                            texty1 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * siTxtTypeH / iScale * 2.5

                            ' The 10 m outer end uses the MM line's normal, which keeps the two
                            ' marks parallel.
                            tx10 = textx1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 10000
                            ty10 = texty1 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 10000
                            AcadArray2(0) = textx1
                            AcadArray2(1) = texty1
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx10
                            AcadArray3(1) = ty10
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            rx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            rx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                            ry9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                            tx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                            ty9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                            AcadArray2(0) = rx8
                            AcadArray2(1) = ry8
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx8
                            AcadArray3(1) = ty8
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                            AcadArray2(0) = rx9
                            AcadArray2(1) = ry9
                            AcadArray2(2) = 0
                            AcadArray3(0) = tx9
                            AcadArray3(1) = ty9
                            AcadArray3(2) = 0
                            acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                            res = "10000"

                            ' HenA and HenO point from the slid base to the 10 m end.
                            HenA = tx10 - textx1
                            HenO = ty10 - texty1
                            textx10 = (textx1 + tx10) / 2
                            texty10 = (texty1 + ty10) / 2
                            ' unitX and normX follow the 10 m mark itself, not the MM line.
                            unitX = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtX
                            unitY = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtY
                            normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtX
                            normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtY

                            If HenA <= 0 And HenO < 0 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            ElseIf HenA > 0 And HenO < 0 Then
                                If Math.Abs(HenO / HenA) > 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            ElseIf HenA < 0 And HenO >= 0 Then
                                If Math.Abs(HenO / HenA) < 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                Else
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            Else
                                textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If

                            If HenA = 0 And HenO = 0 Then
                                Ang1 = 0
                            ElseIf HenA = 0 And HenO > 0 Then
                                Ang1 = PI / 2
                            ElseIf HenA = 0 And HenO < 0 Then
                                Ang1 = (PI / 2) * -1
                            ElseIf HenO = 0 And HenA > 0 Then
                                Ang1 = 0
                            ElseIf HenO = 0 And HenA < 0 Then
                                Ang1 = PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA)
                                If HenO < 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO < 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                ElseIf HenO > 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO > 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                End If
                            End If

                            AcadArray(0) = textx10
                            AcadArray(1) = texty10
                            acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                            PtCircle(0) = textx1
                            PtCircle(1) = texty1
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                            PtCircle(0) = tx10
                            PtCircle(1) = ty10
                            PtCircle(2) = 0
                            acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                        End If

                    End If
                Next
            End If

        End If

        ' Radius 5000 matches the 5 m offset, so each arc joins the end of one 5 m line to the
        ' start of the next, around the boundary corner.
        If EnshowFlg = 0 Then
            PI = Math.Atan(1) * 4
            Radius = 5000
            arcCnt = 0
            ' The loop stops at UBound - 1 because it reads stLine5(i + 1). With a single entry
            ' the body never runs, and only the closing corner below is tested.
            For i = 0 To UBound(stLine5) - 1
                ' Corner i is where boundary i meets boundary i + 1, and its centre is the end of
                ' stLineM(i). stLineM, stLine5 and stLine10 are read as index-parallel arrays. The
                ' wrap-round corner from the last entry back to entry 0 is handled after the loop.
                cenX = stLineM(i).enPoint.ptX
                cenY = stLineM(i).enPoint.ptY
                rx = stLine5(i).enPoint.ptX
                ry = stLine5(i).enPoint.ptY
                tx = stLine5(i + 1).stPoint.ptX
                ty = stLine5(i + 1).stPoint.ptY
                ' And binds tighter than Or, so three cases skip the corner: the two offset ends
                ' already meet within 0.1, leaving no gap to close, or either end sits at (0, 0),
                ' which this code treats as an empty slot. Skipped corners do not count toward
                ' arcCnt.
                If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
                    Continue For
                End If
                ' This block turns the point's offset from the centre into a polar angle in [0,
                ' 2π). Within 0.1 of the vertical or horizontal through the centre it snaps to
                ' π/2, 3π/2, 0 or π. Elsewhere the Atan of the absolute slope is moved into the
                ' right quadrant. If the point coincides with the centre, no branch assigns, and
                ' ArcAng1 keeps the previous corner's value.
                If Math.Abs(rx - cenX) < 0.1 Then
                    If ry > cenY Then
                        ArcAng1 = PI * 0.5
                    ElseIf ry < cenY Then
                        ArcAng1 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ry - cenY) < 0.1 Then
                    If rx > cenX Then
                        ArcAng1 = 0
                    ElseIf rx < cenX Then
                        ArcAng1 = PI
                    End If
                Else
                    ' Worked example: an offset of (-3, 4) from the centre gives Abs(Atan(-4/3)) ≈
                    ' 0.927. The point is in the second quadrant, so ArcAng1 = π - 0.927 ≈ 2.214.
                    ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                    If rx - cenX < 0 And ry - cenY >= 0 Then
                        ArcAng1 = PI - ArcAng1
                    ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                        ' Example: an offset of (3, -4) gives 0.927 and lands in the fourth
                        ' quadrant as 2π - 0.927 ≈ 5.356.
                        ArcAng1 = PI * 2 - ArcAng1
                    ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                        ' Example: an offset of (-3, -4) gives 0.927 + π ≈ 4.069.
                        ArcAng1 = ArcAng1 + PI
                    End If
                End If
                ' Same quadrant mapping for the next line's start point, giving the other end of
                ' the arc.
                If Math.Abs(tx - cenX) < 0.1 Then
                    If ty > cenY Then
                        ArcAng2 = PI * 0.5
                    ElseIf ty < cenY Then
                        ArcAng2 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ty - cenY) < 0.1 Then
                    If tx > cenX Then
                        ArcAng2 = 0
                    ElseIf tx < cenX Then
                        ArcAng2 = PI
                    End If
                Else
                    ' Example: an offset of (3000, 4000) gives Atan(4/3) ≈ 0.927 in the first
                    ' quadrant, and none of the branches below changes it.
                    ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                    If tx - cenX < 0 And ty - cenY >= 0 Then
                        ArcAng2 = PI - ArcAng2
                    ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                        ArcAng2 = PI * 2 - ArcAng2
                    ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                        ArcAng2 = ArcAng2 + PI
                    End If
                End If
                PtCircle(0) = cenX
                PtCircle(1) = cenY
                PtCircle(2) = 0
                ' AutoCAD sweeps counterclockwise from the start angle to the end angle. This
                ' order runs the arc from the next line's start round to this line's end; swapping
                ' the two arguments would draw the rest of the circle instead.
                acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng2, ArcAng1)
                arcCnt = arcCnt + 1
            Next

            ' Closing corner from the last boundary's end back to the first 5 m line's start. Its
            ' centre comes from the last stLineM entry, so stLineM and stLine5 must have the same
            ' length.
            cenX = stLineM(UBound(stLineM)).enPoint.ptX
            cenY = stLineM(UBound(stLineM)).enPoint.ptY
            rx = stLine5(UBound(stLine5)).enPoint.ptX
            ry = stLine5(UBound(stLine5)).enPoint.ptY
            ' tx and ty are the start of entry 0, which closes the ring.
            tx = stLine5(0).stPoint.ptX
            ty = stLine5(0).stPoint.ptY
            ' The same skip rule as in the loop, written as an empty Then because Continue For is
            ' not available outside a loop.
            If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
            Else
                If Math.Abs(rx - cenX) < 0.1 Then
                    If ry > cenY Then
                        ArcAng1 = PI * 0.5
                    ElseIf ry < cenY Then
                        ArcAng1 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ry - cenY) < 0.1 Then
                    If rx > cenX Then
                        ArcAng1 = 0
                    ElseIf rx < cenX Then
                        ArcAng1 = PI
                    End If
                Else
                    ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                    If rx - cenX < 0 And ry - cenY >= 0 Then
                        ArcAng1 = PI - ArcAng1
                    ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                        ArcAng1 = PI * 2 - ArcAng1
                    ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                        ArcAng1 = ArcAng1 + PI
                    End If
                End If
                If Math.Abs(tx - cenX) < 0.1 Then
                    If ty > cenY Then
                        ArcAng2 = PI * 0.5
                    ElseIf ty < cenY Then
                        ArcAng2 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ty - cenY) < 0.1 Then
                    If tx > cenX Then
                        ArcAng2 = 0
                    ElseIf tx < cenX Then
                        ArcAng2 = PI
                    End If
                Else
                    ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                    If tx - cenX < 0 And ty - cenY >= 0 Then
                        ArcAng2 = PI - ArcAng2
                    ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                        ArcAng2 = PI * 2 - ArcAng2
                    ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                        ArcAng2 = ArcAng2 + PI
                    End If
                End If
                PtCircle(0) = cenX
                PtCircle(1) = cenY
                PtCircle(2) = 0
                ' The arguments go in the same order as in the loop, ArcAng2 then ArcAng1.
                acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng2, ArcAng1)
                arcCnt = arcCnt + 1
            End If

            ' arcCnt stays 0 only when every corner, including the closing one, was skipped. The
            ' message tells the user the measurement lines may be wrong and that another start
            ' position may help. Drawing carries on regardless.
            If arcCnt = 0 Then
                MessageBox.Show("測定線が正しく描画できていない可能性があります。" & vbCrLf & "開始位置を変えることで改善する場合があります。", "注意")
            End If

            ' Same pass for the 10 m lines with radius 10000. arcCnt restarts so that each set
            ' warns on its own.
            arcCnt = 0
            Radius = 10000
            ' The bounds are the same as in the 5 m loop; stLine10 is also read index-parallel
            ' with stLineM.
            For i = 0 To UBound(stLine10) - 1
                ' Centres are the same boundary corners as for the 5 m arcs; only the offset lines
                ' and radius change.
                cenX = stLineM(i).enPoint.ptX
                cenY = stLineM(i).enPoint.ptY
                rx = stLine10(i).enPoint.ptX
                ry = stLine10(i).enPoint.ptY
                tx = stLine10(i + 1).stPoint.ptX
                ty = stLine10(i + 1).stPoint.ptY
                ' The same three-way skip applies as for the 5 m corners.
                If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
                    Continue For
                End If
                ' The same polar mapping into 0 to 2π is used as for the 5 m corners.
                If Math.Abs(rx - cenX) < 0.1 Then
                    If ry > cenY Then
                        ArcAng1 = PI * 0.5
                    ElseIf ry < cenY Then
                        ArcAng1 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ry - cenY) < 0.1 Then
                    If rx > cenX Then
                        ArcAng1 = 0
                    ElseIf rx < cenX Then
                        ArcAng1 = PI
                    End If
                Else
                    ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                    If rx - cenX < 0 And ry - cenY >= 0 Then
                        ArcAng1 = PI - ArcAng1
                    ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                        ArcAng1 = PI * 2 - ArcAng1
                    ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                        ArcAng1 = ArcAng1 + PI
                    End If
                End If
                If Math.Abs(tx - cenX) < 0.1 Then
                    If ty > cenY Then
                        ArcAng2 = PI * 0.5
                    ElseIf ty < cenY Then
                        ArcAng2 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ty - cenY) < 0.1 Then
                    If tx > cenX Then
                        ArcAng2 = 0
                    ElseIf tx < cenX Then
                        ArcAng2 = PI
                    End If
                Else
                    ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                    If tx - cenX < 0 And ty - cenY >= 0 Then
                        ArcAng2 = PI - ArcAng2
                    ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                        ArcAng2 = PI * 2 - ArcAng2
                    ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                        ArcAng2 = ArcAng2 + PI
                    End If
                End If
                PtCircle(0) = cenX
                PtCircle(1) = cenY
                PtCircle(2) = 0
                ' The order is ArcAng2 then ArcAng1 again, so the 10 m arcs sweep the same way as
                ' the 5 m arcs.
                acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng2, ArcAng1)
                arcCnt = arcCnt + 1
            Next

            ' Closing 10 m corner from the last entry back to entry 0.
            cenX = stLineM(UBound(stLineM)).enPoint.ptX
            cenY = stLineM(UBound(stLineM)).enPoint.ptY
            rx = stLine10(UBound(stLine10)).enPoint.ptX
            ry = stLine10(UBound(stLine10)).enPoint.ptY
            tx = stLine10(0).stPoint.ptX
            ty = stLine10(0).stPoint.ptY
            ' The closing 10 m corner uses the same skip rule, written as an empty Then branch.
            If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
            Else
                If Math.Abs(rx - cenX) < 0.1 Then
                    If ry > cenY Then
                        ArcAng1 = PI * 0.5
                    ElseIf ry < cenY Then
                        ArcAng1 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ry - cenY) < 0.1 Then
                    If rx > cenX Then
                        ArcAng1 = 0
                    ElseIf rx < cenX Then
                        ArcAng1 = PI
                    End If
                Else
                    ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                    If rx - cenX < 0 And ry - cenY >= 0 Then
                        ArcAng1 = PI - ArcAng1
                    ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                        ArcAng1 = PI * 2 - ArcAng1
                    ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                        ArcAng1 = ArcAng1 + PI
                    End If
                End If
                If Math.Abs(tx - cenX) < 0.1 Then
                    If ty > cenY Then
                        ArcAng2 = PI * 0.5
                    ElseIf ty < cenY Then
                        ArcAng2 = PI * 0.5 + PI
                    End If
                ElseIf Math.Abs(ty - cenY) < 0.1 Then
                    If tx > cenX Then
                        ArcAng2 = 0
                    ElseIf tx < cenX Then
                        ArcAng2 = PI
                    End If
                Else
                    ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                    If tx - cenX < 0 And ty - cenY >= 0 Then
                        ArcAng2 = PI - ArcAng2
                    ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                        ArcAng2 = PI * 2 - ArcAng2
                    ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                        ArcAng2 = ArcAng2 + PI
                    End If
                End If
                PtCircle(0) = cenX
                PtCircle(1) = cenY
                PtCircle(2) = 0
                acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng2, ArcAng1)
                arcCnt = arcCnt + 1
            End If

            ' Separate warning for the 10 m set.
            If arcCnt = 0 Then
                MessageBox.Show("測定線が正しく描画できていない可能性があります。" & vbCrLf & "開始位置を変えることで改善する場合があります。", "注意")
            End If
        End If

        ' Each 5 m line gets a "5m" label at its midpoint, lifted 0.2 text heights off the line
        ' with no shift along it. The start of the text, not its centre, sits at the midpoint.
        If EnshowFlg = 0 Then
            For i = 0 To UBound(stLine5)
                rx = stLine5(i).stPoint.ptX
                ry = stLine5(i).stPoint.ptY
                tx = stLine5(i).enPoint.ptX
                ty = stLine5(i).enPoint.ptY
                ' An all-zero line is an empty slot and gets no label.
                If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                    Continue For
                End If
                ' HenA and HenO are the 5 m line's own direction, because this label lies along
                ' the line itself.
                HenA = tx - rx
                HenO = ty - ry
                textx = (rx + tx) / 2
                texty = (ry + ty) / 2
                normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                ' This flip uses strict tests, unlike the dimension labels. A line pointing
                ' straight down or straight left keeps its direction and gets Ang1 of -π/2 or π.
                If HenA < 0 And HenO < 0 Then
                    ' Example: a line from (1000, 1000) to (0, 0) gives (-1000, -1000). It is
                    ' flipped to (1000, 1000) and gets Ang1 = Atan(1) = π/4, so the text reads
                    ' up-right.
                    HenA = HenA * (-1)
                    HenO = HenO * (-1)
                    ' The flipped case moves against the normal so the label stays on the same
                    ' side as in the unflipped branches.
                    textx = textx - normX * sTextH * 0.2
                    texty = texty - normY * sTextH * 0.2
                ElseIf HenA > 0 And HenO < 0 Then
                    If Math.Abs(HenO / HenA) > 1 Then
                        ' Example: a line from (0, 0) to (1000, -3000) has |slope| 3. It is
                        ' flipped to (-1000, 3000) and gets Atan(-3) + π ≈ 1.893, so the text
                        ' reads upward.
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    Else
                        ' Example: a line from (0, 0) to (3000, -1000) is shallow and keeps its
                        ' direction, giving Ang1 = Atan(-1/3) ≈ -0.322.
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If
                ElseIf HenA < 0 And HenO > 0 Then
                    If Math.Abs(HenO / HenA) < 1 Then
                        ' Example: a line from (0, 0) to (-3000, 1000) is shallow. It is flipped
                        ' to (3000, -1000) and also gets about -0.322.
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If
                Else
                    ' All other directions, including straight down and straight left, add the
                    ' normal offset with no flip.
                    textx = textx + normX * sTextH * 0.2
                    texty = texty + normY * sTextH * 0.2
                End If

                ' Same arctangent rules as for the dimension labels.
                If HenA = 0 And HenO = 0 Then
                    Ang1 = 0
                ElseIf HenA = 0 And HenO > 0 Then
                    Ang1 = PI / 2
                ElseIf HenA = 0 And HenO < 0 Then
                    Ang1 = (PI / 2) * -1
                ElseIf HenO = 0 And HenA > 0 Then
                    Ang1 = 0
                ElseIf HenO = 0 And HenA < 0 Then
                    Ang1 = PI
                Else
                    Ang1 = Math.Atan(HenO / HenA)
                    If HenO < 0 And HenA > 0 Then
                        Ang1 = Math.Atan(HenO / HenA)
                    ElseIf HenO < 0 And HenA < 0 Then
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    ElseIf HenO > 0 And HenA > 0 Then
                        Ang1 = Math.Atan(HenO / HenA)
                    ElseIf HenO > 0 And HenA < 0 Then
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    End If
                End If

                AcadArray(0) = textx
                AcadArray(1) = texty
                ' The text is inserted at the lifted midpoint and then turned by Ang1 about that
                ' same point.
                acad.ActiveDocument.ModelSpace.AddText("5m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
            Next

            ' HeisaFlg 0 adds "5m" labels to both lines of every stNewHassanM5 entry, with the
            ' same placement rules.
            If HeisaFlg = 0 Then
                For i = 0 To UBound(stNewHassanM5)
                    rx = stNewHassanM5(i).stLine(0).stPoint.ptX
                    ry = stNewHassanM5(i).stLine(0).stPoint.ptY
                    tx = stNewHassanM5(i).stLine(0).enPoint.ptX
                    ty = stNewHassanM5(i).stLine(0).enPoint.ptY
                    ' An all-zero stLine(0) means this entry has no first line to label.
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    If HenA < 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO > 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If

                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText("5m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
                Next

                ' Second line of each 5 m entry.
                For i = 0 To UBound(stNewHassanM5)
                    rx = stNewHassanM5(i).stLine(1).stPoint.ptX
                    ry = stNewHassanM5(i).stLine(1).stPoint.ptY
                    tx = stNewHassanM5(i).stLine(1).enPoint.ptX
                    ty = stNewHassanM5(i).stLine(1).enPoint.ptY
                    ' An all-zero stLine(1) means this entry has no second line to label.
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    If HenA < 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO > 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If

                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText("5m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
                Next
            End If

            ' "10m" labels for the 10 m offset lines, using the same placement as the "5m" labels.
            For i = 0 To UBound(stLine10)
                rx = stLine10(i).stPoint.ptX
                ry = stLine10(i).stPoint.ptY
                tx = stLine10(i).enPoint.ptX
                ty = stLine10(i).enPoint.ptY
                ' An all-zero 10 m line is an empty slot and gets no label.
                If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                    Continue For
                End If
                HenA = tx - rx
                HenO = ty - ry
                textx = (rx + tx) / 2
                texty = (ry + ty) / 2
                normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                If HenA < 0 And HenO < 0 Then
                    HenA = HenA * (-1)
                    HenO = HenO * (-1)
                    textx = textx - normX * sTextH * 0.2
                    texty = texty - normY * sTextH * 0.2
                ElseIf HenA > 0 And HenO < 0 Then
                    If Math.Abs(HenO / HenA) > 1 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If
                ElseIf HenA < 0 And HenO > 0 Then
                    If Math.Abs(HenO / HenA) < 1 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If
                Else
                    textx = textx + normX * sTextH * 0.2
                    texty = texty + normY * sTextH * 0.2
                End If

                If HenA = 0 And HenO = 0 Then
                    Ang1 = 0
                ElseIf HenA = 0 And HenO > 0 Then
                    Ang1 = PI / 2
                ElseIf HenA = 0 And HenO < 0 Then
                    Ang1 = (PI / 2) * -1
                ElseIf HenO = 0 And HenA > 0 Then
                    Ang1 = 0
                ElseIf HenO = 0 And HenA < 0 Then
                    Ang1 = PI
                Else
                    Ang1 = Math.Atan(HenO / HenA)
                    If HenO < 0 And HenA > 0 Then
                        Ang1 = Math.Atan(HenO / HenA)
                    ElseIf HenO < 0 And HenA < 0 Then
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    ElseIf HenO > 0 And HenA > 0 Then
                        Ang1 = Math.Atan(HenO / HenA)
                    ElseIf HenO > 0 And HenA < 0 Then
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA) + PI
                    End If
                End If

                AcadArray(0) = textx
                AcadArray(1) = texty
                acad.ActiveDocument.ModelSpace.AddText("10m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
            Next

            ' HeisaFlg 0 adds "10m" labels to both lines of every stNewHassanM10 entry.
            If HeisaFlg = 0 And EnshowFlg = 0 Then
                For i = 0 To UBound(stNewHassanM10)
                    rx = stNewHassanM10(i).stLine(0).stPoint.ptX
                    ry = stNewHassanM10(i).stLine(0).stPoint.ptY
                    tx = stNewHassanM10(i).stLine(0).enPoint.ptX
                    ty = stNewHassanM10(i).stLine(0).enPoint.ptY
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    If HenA < 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO > 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If

                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText("10m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
                Next

                ' Second line of each 10 m entry.
                For i = 0 To UBound(stNewHassanM10)
                    rx = stNewHassanM10(i).stLine(1).stPoint.ptX
                    ry = stNewHassanM10(i).stLine(1).stPoint.ptY
                    tx = stNewHassanM10(i).stLine(1).enPoint.ptX
                    ty = stNewHassanM10(i).stLine(1).enPoint.ptY
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    If HenA < 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx - normX * sTextH * 0.2
                        texty = texty - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO > 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx - normX * sTextH * 0.2
                            texty = texty - normY * sTextH * 0.2
                        Else
                            textx = textx + normX * sTextH * 0.2
                            texty = texty + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + normX * sTextH * 0.2
                        texty = texty + normY * sTextH * 0.2
                    End If

                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText("10m", AcadArray, sTextH).Rotate(AcadArray, Ang1)
                Next
            End If
        End If

        ' Deemed-boundary labels need both bMinashiLine and bMinashiName.
        If EnshowFlg = 0 Then
            If bMinashiLine And bMinashiName Then
                ' With HeisaFlg 1 the labels come from stLineM, the same set the deemed lines were
                ' drawn from in that layout.
                If HeisaFlg = 1 Then
                    For i = 0 To UBound(stLineM)
                        rx = stLineM(i).stPoint.ptX
                        ry = stLineM(i).stPoint.ptY
                        tx = stLineM(i).enPoint.ptX
                        ty = stLineM(i).enPoint.ptY
                        ' sameFlg is reset for each boundary line, so a match does not carry over
                        ' to the next one.
                        sameFlg = 0
                        ' A stLineM line that matches an OrgnLine at both ends within 1 unit, in
                        ' the same direction, gets no label. A match with the ends swapped does
                        ' not count.
                        For ii As Integer = 0 To UBound(OrgnLine)
                            textx = OrgnLine(ii).stPoint.ptX
                            texty = OrgnLine(ii).stPoint.ptY
                            twx = OrgnLine(ii).enPoint.ptX
                            twy = OrgnLine(ii).enPoint.ptY
                            ' Example: a stLineM line from (0, 0) to (5000, 0) matches an OrgnLine
                            ' from (0.5, 0) to (5000, 0.8), since every coordinate differs by less
                            ' than 1.
                            If Math.Abs(rx - textx) < 1 And Math.Abs(ry - texty) < 1 And Math.Abs(tx - twx) < 1 And Math.Abs(ty - twy) < 1 Then
                                sameFlg = 1
                            End If
                        Next
                        ' The all-zero test runs after the OrgnLine scan, so an empty slot is
                        ' still compared with every OrgnLine before it is skipped.
                        If sameFlg = 0 Then
                            If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                                Continue For
                            End If
                            HenA = tx - rx
                            HenO = ty - ry
                            textx = (rx + tx) / 2
                            texty = (ry + ty) / 2
                            ' unitX and unitY run along the boundary itself; the half-width shift
                            ' moves the text back along it.
                            unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                            unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                            normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                            normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                            ' The label is centred on the midpoint: dividing by 2 moves the start
                            ' back half the estimated width. With sTextH 250, six characters give
                            ' 6 * 325 / 2 = 975.
                            res = "みなし境界線"
                            ' Same flip rules as for the dimension labels; only the along-line
                            ' shift is halved rather than quartered.
                            If HenA <= 0 And HenO < 0 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                            ElseIf HenA > 0 And HenO < 0 Then
                                If Math.Abs(HenO / HenA) > 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                    texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                                Else
                                    textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                    texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            ElseIf HenA < 0 And HenO >= 0 Then
                                If Math.Abs(HenO / HenA) < 1 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    ' Example: a boundary from (6000, 0) to (0, 0) is flipped
                                    ' here. With sTextH 250 the start moves from the midpoint at x
                                    ' 3000 to x 2025, and the text reads left to right at angle 0.
                                    ' Its estimated 1950 width ends near x 3975, so the text is
                                    ' centred on the midpoint.
                                    textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                    texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                                Else
                                    textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                    texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                                End If
                            Else
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                            End If

                            ' Same arctangent rules as above.
                            If HenA = 0 And HenO = 0 Then
                                Ang1 = 0
                            ElseIf HenA = 0 And HenO > 0 Then
                                Ang1 = PI / 2
                            ElseIf HenA = 0 And HenO < 0 Then
                                Ang1 = (PI / 2) * -1
                            ElseIf HenO = 0 And HenA > 0 Then
                                Ang1 = 0
                            ElseIf HenO = 0 And HenA < 0 Then
                                Ang1 = PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA)
                                If HenO < 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO < 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                ElseIf HenO > 0 And HenA > 0 Then
                                    Ang1 = Math.Atan(HenO / HenA)
                                ElseIf HenO > 0 And HenA < 0 Then
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA) + PI
                                End If
                            End If

                            AcadArray(0) = textx
                            AcadArray(1) = texty
                            acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)
                        End If
                    Next
                End If

                ' HeisaFlg 0 labels every non-empty MM line. There is no OrgnLine match test here.
                If HeisaFlg = 0 Then
                    For i = 0 To UBound(stNewHassanMM)
                        rx = stNewHassanMM(i).stLine(0).stPoint.ptX
                        ry = stNewHassanMM(i).stLine(0).stPoint.ptY
                        tx = stNewHassanMM(i).stLine(0).enPoint.ptX
                        ty = stNewHassanMM(i).stLine(0).enPoint.ptY
                        ' An all-zero first line marks an empty MM entry.
                        If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                            Continue For
                        End If
                        HenA = tx - rx
                        HenO = ty - ry
                        textx = (rx + tx) / 2
                        texty = (ry + ty) / 2
                        unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                        unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                        normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                        normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                        res = "みなし境界線"
                        If HenA <= 0 And HenO < 0 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        ElseIf HenA > 0 And HenO < 0 Then
                            If Math.Abs(HenO / HenA) > 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                            Else
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        ElseIf HenA < 0 And HenO >= 0 Then
                            If Math.Abs(HenO / HenA) < 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                            Else
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If

                        If HenA = 0 And HenO = 0 Then
                            Ang1 = 0
                        ElseIf HenA = 0 And HenO > 0 Then
                            Ang1 = PI / 2
                        ElseIf HenA = 0 And HenO < 0 Then
                            Ang1 = (PI / 2) * -1
                        ElseIf HenO = 0 And HenA > 0 Then
                            Ang1 = 0
                        ElseIf HenO = 0 And HenA < 0 Then
                            Ang1 = PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA)
                            If HenO < 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO < 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            ElseIf HenO > 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO > 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            End If
                        End If

                        AcadArray(0) = textx
                        AcadArray(1) = texty
                        acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)
                    Next

                    ' Second line of each MM entry gets its own label.
                    For i = 0 To UBound(stNewHassanMM)
                        rx = stNewHassanMM(i).stLine(1).stPoint.ptX
                        ry = stNewHassanMM(i).stLine(1).stPoint.ptY
                        tx = stNewHassanMM(i).stLine(1).enPoint.ptX
                        ty = stNewHassanMM(i).stLine(1).enPoint.ptY
                        If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                            Continue For
                        End If
                        HenA = tx - rx
                        HenO = ty - ry
                        textx = (rx + tx) / 2
                        texty = (ry + ty) / 2
                        unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                        unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                        normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                        normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                        res = "みなし境界線"
                        If HenA <= 0 And HenO < 0 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        ElseIf HenA > 0 And HenO < 0 Then
                            If Math.Abs(HenO / HenA) > 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                            Else
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        ElseIf HenA < 0 And HenO >= 0 Then
                            If Math.Abs(HenO / HenA) < 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                            Else
                                textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                                texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If

                        If HenA = 0 And HenO = 0 Then
                            Ang1 = 0
                        ElseIf HenA = 0 And HenO > 0 Then
                            Ang1 = PI / 2
                        ElseIf HenA = 0 And HenO < 0 Then
                            Ang1 = (PI / 2) * -1
                        ElseIf HenO = 0 And HenA > 0 Then
                            Ang1 = 0
                        ElseIf HenO = 0 And HenA < 0 Then
                            Ang1 = PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA)
                            If HenO < 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO < 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            ElseIf HenO > 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO > 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            End If
                        End If

                        AcadArray(0) = textx
                        AcadArray(1) = texty
                        acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)
                    Next
                End If
            End If
        End If

        ' Road lines and width marks are drawn whatever EnshowFlg and HeisaFlg hold.
        If bRoadWideWrite Then
            ' stRoadOppLine entries are drawn as plain lines with no label.
            For i = 0 To UBound(stRoadOppLine)
                ' An entry whose start X is 0 is treated as empty and skipped.
                If stRoadOppLine(i).stPoint.ptX <> 0 Then
                    rx = stRoadOppLine(i).stPoint.ptX
                    ry = stRoadOppLine(i).stPoint.ptY
                    tx = stRoadOppLine(i).enPoint.ptX
                    ty = stRoadOppLine(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                End If
            Next

            For i = 0 To UBound(stRoadWideLine)
                ' The same start-X test marks empty slots in the road width lines.
                If stRoadWideLine(i).stPoint.ptX <> 0 Then
                    rx = stRoadWideLine(i).stPoint.ptX
                    ry = stRoadWideLine(i).stPoint.ptY
                    tx = stRoadWideLine(i).enPoint.ptX
                    ty = stRoadWideLine(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                    ' The width label is the line length rounded to a whole unit, so 5999.6 shows
                    ' as 6000. Math.Round rounds halves to even, so 4000.5 shows as 4000.
                    dist = Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2)
                    dist = Math.Round(dist, 0)
                    ' The label sits along the width line itself, and its text-width estimate uses
                    ' the digits of dist.
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                    unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    ' Same flip rules as for the dimension labels, quartering the estimated width.
                    If HenA <= 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        ' Example: a rounded width of 6000 has four digits, so with sTextH 250 the
                        ' start moves 4 * 325 / 4 = 325 along the width line.
                        textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                        texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO >= 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + unitX * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                        texty = texty + unitY * (Len(dist.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                    End If

                    ' Same arctangent rules as above.
                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText(CStr(dist), AcadArray, sTextH).Rotate(AcadArray, Ang1)

                    ' End circles of radius sTextH / 5 mark where the width is measured from and
                    ' to.
                    PtCircle(0) = rx
                    PtCircle(1) = ry
                    PtCircle(2) = 0
                    acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                    PtCircle(0) = tx
                    PtCircle(1) = ty
                    PtCircle(2) = 0
                    acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)
                End If
            Next
        End If

        ' When stRoadCntr is Nothing, nothing is drawn and the linetype is left as it is.
        If bRoadCntrWrite Then
            If stRoadCntr IsNot Nothing Then
                ' Road centre lines are dashed. The labels added inside this loop are created
                ' while CENTER is active too.
                acad.ActiveDocument.ActiveLinetype = acad.ActiveDocument.Linetypes.Item("CENTER")
                For i = 0 To UBound(stRoadCntr)
                    rx = stRoadCntr(i).stPoint.ptX
                    ry = stRoadCntr(i).stPoint.ptY
                    tx = stRoadCntr(i).enPoint.ptX
                    ty = stRoadCntr(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    ' The line is added before the all-zero test, so an empty slot still reaches
                    ' AddLine but gets no label.
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = (rx + tx) / 2
                    texty = (ry + ty) / 2
                    unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                    unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    ' "道路中心線" is five characters, so its start moves back 5 * 325 / 2 ≈ 812 when
                    ' sTextH is 250.
                    res = "道路中心線"
                    ' Same flip rules as for the deemed-boundary labels, halving the estimated
                    ' width.
                    If HenA <= 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO >= 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                    End If

                    ' Same arctangent rules as above.
                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)
                Next
                ' Restored once, after all centre lines and labels.
                acad.ActiveDocument.ActiveLinetype = vOldLineTp
            End If
        End If

        ' EnshowFlg 1 draws the E and ER sets, their corner arcs, labels and marks.
        If EnshowFlg = 1 Then
            ' At least two entries are needed before a set is drawn; a single entry is skipped
            ' like Nothing.
            If stLineER3 IsNot Nothing AndAlso UBound(stLineER3) >= 1 Then
                For i = 0 To UBound(stLineER3)
                    rx = stLineER3(i).stPoint.ptX
                    ry = stLineER3(i).stPoint.ptY
                    tx = stLineER3(i).enPoint.ptX
                    ty = stLineER3(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            End If

            ' Same two-entry rule for the ER5 lines.
            If stLineER5 IsNot Nothing AndAlso UBound(stLineER5) >= 1 Then
                For i = 0 To UBound(stLineER5)
                    rx = stLineER5(i).stPoint.ptX
                    ry = stLineER5(i).stPoint.ptY
                    tx = stLineER5(i).enPoint.ptX
                    ty = stLineER5(i).enPoint.ptY
                    AcadArray2(0) = rx
                    AcadArray2(1) = ry
                    AcadArray2(2) = 0
                    AcadArray3(0) = tx
                    AcadArray3(1) = ty
                    AcadArray3(2) = 0
                    acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                Next
            End If

            ' PI is set to π again before the arc passes; it holds the same value it was given
            ' at the start.
            PI = Math.Atan(1) * 4

            ' 3000-radius arcs around the corners of stLineE, joining consecutive stLineE3 sides.
            ' stLineE must be index-parallel with stLineE3.
            If stLineE3 IsNot Nothing AndAlso UBound(stLineE3) >= 1 Then
                Radius = 3000
                arcCnt = 0
                ' Unlike the EnshowFlg 0 passes, this loop runs through the last index and handles
                ' the wrap-round corner inside the loop.
                For i = 0 To UBound(stLineE3)
                    arcFlg = 1
                    If i <> UBound(stLineE3) Then
                        ' A corner gets an arc unless both this side's EndPnt and the next side's
                        ' StrPnt are False; the last side pairs with side 0. stEdgBrdr3 must hold
                        ' an entry for every index of stLineE3.
                        If Not stEdgBrdr3(i).EndPnt And Not stEdgBrdr3(i + 1).StrPnt Then
                            ' Example: EndPnt True on side 2 is enough to give corner 2 an arc,
                            ' even when side 3's StrPnt is False.
                            arcFlg = 0
                        End If
                    ElseIf Not stEdgBrdr3(UBound(stLineE3)).EndPnt And Not stEdgBrdr3(0).StrPnt Then
                        arcFlg = 0
                    End If
                    ' The reset keeps a skipped or unassigned corner from reusing angles left over
                    ' from the previous corner.
                    ArcAng1 = 0
                    ArcAng2 = 0
                    If arcFlg = 1 Then
                        ' Reading stLineE3(i + 2) would run past the end for the last two sides,
                        ' so those two corners are set up by hand. At UBound - 1 the side after
                        ' next wraps to entry 0. At UBound the next side wraps to entry 0 and the
                        ' one after to entry 1. All three branches follow the same pattern: the
                        ' centre is the end of stLineE(i), and the arc ends are the end of this
                        ' offset side and the start of the next.
                        If i = UBound(stLineE3) - 1 Then
                            cenX = stLineE(UBound(stLineE) - 1).enPoint.ptX
                            cenY = stLineE(UBound(stLineE) - 1).enPoint.ptY
                            rx = stLineE3(UBound(stLineE3) - 1).enPoint.ptX
                            ry = stLineE3(UBound(stLineE3) - 1).enPoint.ptY
                            tx = stLineE3(UBound(stLineE3)).stPoint.ptX
                            ty = stLineE3(UBound(stLineE3)).stPoint.ptY
                            ' textx and texty are borrowed here for the start of the side after
                            ' next, not for a text position.
                            textx = stLineE3(0).stPoint.ptX
                            texty = stLineE3(0).stPoint.ptY
                        ElseIf i = UBound(stLineE3) Then
                            ' With exactly two sides, i = 0 takes the UBound - 1 branch and i = 1
                            ' takes this one, so the general branch never runs.
                            cenX = stLineE(UBound(stLineE)).enPoint.ptX
                            cenY = stLineE(UBound(stLineE)).enPoint.ptY
                            rx = stLineE3(UBound(stLineE3)).enPoint.ptX
                            ry = stLineE3(UBound(stLineE3)).enPoint.ptY
                            tx = stLineE3(0).stPoint.ptX
                            ty = stLineE3(0).stPoint.ptY
                            textx = stLineE3(1).stPoint.ptX
                            texty = stLineE3(1).stPoint.ptY
                        Else
                            ' General corner: the centre is the end of stLineE(i), and the arc
                            ' ends are the end of stLineE3(i) and the start of stLineE3(i + 1).
                            cenX = stLineE(i).enPoint.ptX
                            cenY = stLineE(i).enPoint.ptY
                            rx = stLineE3(i).enPoint.ptX
                            ry = stLineE3(i).enPoint.ptY
                            tx = stLineE3(i + 1).stPoint.ptX
                            ty = stLineE3(i + 1).stPoint.ptY
                            textx = stLineE3(i + 2).stPoint.ptX
                            texty = stLineE3(i + 2).stPoint.ptY
                        End If
                        ' The same three-way skip as for the 5 m corners: ends already meeting
                        ' within 0.1, or either end at (0, 0).
                        If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
                            Continue For
                        End If
                        ' Same polar-angle mapping into [0, 2π) as for the 5 m corners.
                        If Math.Abs(rx - cenX) < 0.1 Then
                            If ry > cenY Then
                                ArcAng1 = PI * 0.5
                            ElseIf ry < cenY Then
                                ArcAng1 = PI * 0.5 + PI
                            End If
                        ElseIf Math.Abs(ry - cenY) < 0.1 Then
                            If rx > cenX Then
                                ArcAng1 = 0
                            ElseIf rx < cenX Then
                                ArcAng1 = PI
                            End If
                        Else
                            ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                            If rx - cenX < 0 And ry - cenY >= 0 Then
                                ArcAng1 = PI - ArcAng1
                            ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                                ArcAng1 = PI * 2 - ArcAng1
                            ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                                ArcAng1 = ArcAng1 + PI
                            End If
                        End If
                        ' When the next side's start lies on the corner centre (within 0.0001),
                        ' its angle from the centre is undefined. The start of the side after it,
                        ' held in textx and texty, supplies the end angle instead.
                        If Math.Abs(tx - cenX) < 0.0001 And Math.Abs(ty - cenY) < 0.0001 Then
                            If Math.Abs(textx - cenX) < 0.1 Then
                                If texty > cenY Then
                                    ArcAng2 = PI * 0.5
                                ElseIf texty < cenY Then
                                    ArcAng2 = PI * 0.5 + PI
                                End If
                            ElseIf Math.Abs(texty - cenY) < 0.1 Then
                                If textx > cenX Then
                                    ArcAng2 = 0
                                ElseIf textx < cenX Then
                                    ArcAng2 = PI
                                End If
                            Else
                                ' Angle of the side after next, used when the next side starts on
                                ' the centre.
                                ArcAng2 = Math.Abs(Math.Atan((texty - cenY) / (textx - cenX)))
                                If textx - cenX < 0 And texty - cenY >= 0 Then
                                    ArcAng2 = PI - ArcAng2
                                ElseIf textx - cenX >= 0 And texty - cenY < 0 Then
                                    ArcAng2 = PI * 2 - ArcAng2
                                ElseIf textx - cenX < 0 And texty - cenY < 0 Then
                                    ArcAng2 = ArcAng2 + PI
                                End If
                            End If
                        ElseIf Math.Abs(tx - cenX) < 0.1 Then
                            If ty > cenY Then
                                ArcAng2 = PI * 0.5
                            ElseIf ty < cenY Then
                                ArcAng2 = PI * 0.5 + PI
                            End If
                        ElseIf Math.Abs(ty - cenY) < 0.1 Then
                            If tx > cenX Then
                                ArcAng2 = 0
                            ElseIf tx < cenX Then
                                ArcAng2 = PI
                            End If
                        Else
                            ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                            If tx - cenX < 0 And ty - cenY >= 0 Then
                                ArcAng2 = PI - ArcAng2
                            ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                                ArcAng2 = PI * 2 - ArcAng2
                            ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                                ArcAng2 = ArcAng2 + PI
                            End If
                        End If
                        ' ArcAng1 and ArcAng2 are reset to 0 for each corner, so a corner whose
                        ' two angles are both still 0 adds no arc.
                        If ArcAng1 = 0 And ArcAng2 = 0 Then
                            Continue For
                        End If
                        PtCircle(0) = cenX
                        PtCircle(1) = cenY
                        PtCircle(2) = 0
                        ' Start and end are ArcAng1 then ArcAng2 here, the reverse of the order
                        ' used for the 5 m and 10 m corners when EnshowFlg is 0. AutoCAD sweeps
                        ' counterclockwise from start to end, so swapping them would draw the
                        ' complementary part of the circle.
                        acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng1, ArcAng2)
                        arcCnt = arcCnt + 1
                    End If
                Next
            End If

            ' arcCnt restarts for the 5000 pass.
            arcCnt = 0
            ' Same corner pass for stLineE5 with radius 5000, using the stEdgBrdr5 flags and the
            ' same stLineE centres.
            If stLineE5 IsNot Nothing AndAlso UBound(stLineE5) >= 1 Then
                Radius = 5000
                For i = 0 To UBound(stLineE5)
                    arcFlg = 1
                    If i <> UBound(stLineE5) Then
                        ' The same flag rule: no arc only when both this side's EndPnt and the
                        ' next side's StrPnt are False.
                        If Not stEdgBrdr5(i).EndPnt And Not stEdgBrdr5(i + 1).StrPnt Then
                            arcFlg = 0
                        End If
                    ElseIf Not stEdgBrdr5(UBound(stLineE5)).EndPnt And Not stEdgBrdr5(0).StrPnt Then
                        arcFlg = 0
                    End If
                    ArcAng1 = 0
                    ArcAng2 = 0
                    If arcFlg = 1 Then
                        ' The same wrap-round special cases as the 3000 pass, for the same reason.
                        If i = UBound(stLineE5) - 1 Then
                            cenX = stLineE(UBound(stLineE) - 1).enPoint.ptX
                            cenY = stLineE(UBound(stLineE) - 1).enPoint.ptY
                            rx = stLineE5(UBound(stLineE5) - 1).enPoint.ptX
                            ry = stLineE5(UBound(stLineE5) - 1).enPoint.ptY
                            tx = stLineE5(UBound(stLineE5)).stPoint.ptX
                            ty = stLineE5(UBound(stLineE5)).stPoint.ptY
                            textx = stLineE5(0).stPoint.ptX
                            texty = stLineE5(0).stPoint.ptY
                        ElseIf i = UBound(stLineE5) Then
                            cenX = stLineE(UBound(stLineE)).enPoint.ptX
                            cenY = stLineE(UBound(stLineE)).enPoint.ptY
                            rx = stLineE5(UBound(stLineE5)).enPoint.ptX
                            ry = stLineE5(UBound(stLineE5)).enPoint.ptY
                            tx = stLineE5(0).stPoint.ptX
                            ty = stLineE5(0).stPoint.ptY
                            textx = stLineE5(1).stPoint.ptX
                            texty = stLineE5(1).stPoint.ptY
                        Else
                            cenX = stLineE(i).enPoint.ptX
                            cenY = stLineE(i).enPoint.ptY
                            rx = stLineE5(i).enPoint.ptX
                            ry = stLineE5(i).enPoint.ptY
                            tx = stLineE5(i + 1).stPoint.ptX
                            ty = stLineE5(i + 1).stPoint.ptY
                            textx = stLineE5(i + 2).stPoint.ptX
                            texty = stLineE5(i + 2).stPoint.ptY
                        End If
                        ' The same three-way skip applies as in the 3000 pass.
                        If Math.Abs(rx - tx) < 0.1 And Math.Abs(ry - ty) < 0.1 Or rx = 0 And ry = 0 Or tx = 0 And ty = 0 Then
                            Continue For
                        End If
                        ' The same polar mapping into 0 to 2π is used as in the 3000 pass.
                        If Math.Abs(rx - cenX) < 0.1 Then
                            If ry > cenY Then
                                ArcAng1 = PI * 0.5
                            ElseIf ry < cenY Then
                                ArcAng1 = PI * 0.5 + PI
                            End If
                        ElseIf Math.Abs(ry - cenY) < 0.1 Then
                            If rx > cenX Then
                                ArcAng1 = 0
                            ElseIf rx < cenX Then
                                ArcAng1 = PI
                            End If
                        Else
                            ArcAng1 = Math.Abs(Math.Atan((ry - cenY) / (rx - cenX)))
                            If rx - cenX < 0 And ry - cenY >= 0 Then
                                ArcAng1 = PI - ArcAng1
                            ElseIf rx - cenX >= 0 And ry - cenY < 0 Then
                                ArcAng1 = PI * 2 - ArcAng1
                            ElseIf rx - cenX < 0 And ry - cenY < 0 Then
                                ArcAng1 = ArcAng1 + PI
                            End If
                        End If
                        ' The same fallback to the side after next when the next start lies on the
                        ' centre.
                        If Math.Abs(tx - cenX) < 0.0001 And Math.Abs(ty - cenY) < 0.0001 Then
                            If Math.Abs(textx - cenX) < 0.1 Then
                                If texty > cenY Then
                                    ArcAng2 = PI * 0.5
                                ElseIf texty < cenY Then
                                    ArcAng2 = PI * 0.5 + PI
                                End If
                            ElseIf Math.Abs(texty - cenY) < 0.1 Then
                                If textx > cenX Then
                                    ArcAng2 = 0
                                ElseIf textx < cenX Then
                                    ArcAng2 = PI
                                End If
                            Else
                                ArcAng2 = Math.Abs(Math.Atan((texty - cenY) / (textx - cenX)))
                                If textx - cenX < 0 And texty - cenY >= 0 Then
                                    ArcAng2 = PI - ArcAng2
                                ElseIf textx - cenX >= 0 And texty - cenY < 0 Then
                                    ArcAng2 = PI * 2 - ArcAng2
                                ElseIf textx - cenX < 0 And texty - cenY < 0 Then
                                    ArcAng2 = ArcAng2 + PI
                                End If
                            End If
                        ElseIf Math.Abs(tx - cenX) < 0.1 Then
                            If ty > cenY Then
                                ArcAng2 = PI * 0.5
                            ElseIf ty < cenY Then
                                ArcAng2 = PI * 0.5 + PI
                            End If
                        ElseIf Math.Abs(ty - cenY) < 0.1 Then
                            If tx > cenX Then
                                ArcAng2 = 0
                            ElseIf tx < cenX Then
                                ArcAng2 = PI
                            End If
                        Else
                            ArcAng2 = Math.Abs(Math.Atan((ty - cenY) / (tx - cenX)))
                            If tx - cenX < 0 And ty - cenY >= 0 Then
                                ArcAng2 = PI - ArcAng2
                            ElseIf tx - cenX >= 0 And ty - cenY < 0 Then
                                ArcAng2 = PI * 2 - ArcAng2
                            ElseIf tx - cenX < 0 And ty - cenY < 0 Then
                                ArcAng2 = ArcAng2 + PI
                            End If
                        End If
                        ' Both angles still at their reset value of 0 means no arc for this
                        ' corner.
                        If ArcAng1 = 0 And ArcAng2 = 0 Then
                            Continue For
                        End If
                        PtCircle(0) = cenX
                        PtCircle(1) = cenY
                        PtCircle(2) = 0
                        ' Arc direction matches the 3000 pass: ArcAng1 to ArcAng2.
                        acad.ActiveDocument.ModelSpace.AddArc(PtCircle, Radius, ArcAng1, ArcAng2)
                        arcCnt = arcCnt + 1
                    End If
                Next
            End If

            ' The two-entry gate also governs the labels and marks, so a single ER3 side is
            ' neither drawn nor labelled.
            If stLineER3 IsNot Nothing AndAlso UBound(stLineER3) >= 1 Then
                ' ReDim leaves every slot 0, which the ER5 pass reads as "no 3000 mark on this
                ' side".
                ReDim er3MidX(UBound(stLineER3))
                ReDim er3MidY(UBound(stLineER3))
                For i = 0 To UBound(stLineER3)
                    rx = stLineER3(i).stPoint.ptX
                    ry = stLineER3(i).stPoint.ptY
                    tx = stLineER3(i).enPoint.ptX
                    ty = stLineER3(i).enPoint.ptY
                    ' All-zero sides are skipped before anything is recorded, so their er3MidX and
                    ' er3MidY slots stay 0.
                    If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                        Continue For
                    End If
                    ' Sides shorter than 4000 get neither the label nor the distance marks,
                    ' because Continue For leaves before both.
                    If Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2) < 4000 Then
                        Continue For
                    End If
                    ' With distance marks on, the label anchor moves to one third of the side,
                    ' because the 3000 mark below starts at the midpoint. Without marks the anchor
                    ' is the midpoint. Example: for a side from (0, 0) to (9000, 0) the anchor
                    ' starts at 3000 instead of 4500, before the text-width shift.
                    If bRikauDstncWrite Then
                        divNum = 3
                    Else
                        divNum = 2
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = rx + (tx - rx) / divNum
                    texty = ry + (ty - ry) / divNum
                    ' unitX and unitY run along the side and normX and normY across it; both are
                    ' taken before any flip.
                    unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                    unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    ' "1階の延焼ライン" is eight characters, so its start moves back 8 * 325 / 2 = 1300
                    ' when sTextH is 250.
                    res = "1階の延焼ライン"
                    ' Same flip rules as for the deemed-boundary labels.
                    If HenA <= 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO >= 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                    End If

                    ' Same arctangent rules as above.
                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    ' The label is added before the marks are decided, so it appears even when
                    ' neither probe finds a side for the marks.
                    acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                    ' Marks need the distance option and a side longer than 2000.
                    If bRikauDstncWrite Then
                        If Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2) > 2000 Then
                            ' The marks start at the true midpoint, not at the one-third label
                            ' anchor.
                            textx = (rx + tx) / 2
                            texty = (ry + ty) / 2
                            ' Recorded so the ER5 pass can skip sides that already carry a 3000
                            ' mark. Slots never written keep 0 from the ReDim.
                            er3MidX(i) = textx
                            er3MidY(i) = texty
                            ' A short probe from 2900 to 3100 out along the NormalVectorLC side
                            ' tests where the 3000 mark should go. If it crosses an OrgnLine or a
                            ' road centre line, the mark goes on that side (j = 1). Otherwise the
                            ' NormalVectorRC side is probed the same way (j = 2). If neither probe
                            ' crosses anything, j stays 0 and this side gets no mark.
                            twx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 3000
                            twy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 3000
                            tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 3100
                            ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 3100
                            ' The probe window here is 2900 to 3100, wider than the ±10 window
                            ' used for the 5 m and 10 m marks.
                            dx = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 2900
                            dy = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 2900
                            j = 0
                            ' Any OrgnLine crossing the LC probe sets j to 1, and later lines that
                            ' do not cross leave it set.
                            For ii As Integer = 0 To UBound(OrgnLine)
                                rx1 = OrgnLine(ii).stPoint.ptX
                                ry1 = OrgnLine(ii).stPoint.ptY
                                tx1 = OrgnLine(ii).enPoint.ptX
                                ty1 = OrgnLine(ii).enPoint.ptY
                                If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                    j = 1
                                End If
                            Next
                            ' Crossing a road centre line counts the same as crossing an OrgnLine
                            ' when choosing the side.
                            If stRoadCntr IsNot Nothing Then
                                For ii As Integer = 0 To UBound(stRoadCntr)
                                    rx1 = stRoadCntr(ii).stPoint.ptX
                                    ry1 = stRoadCntr(ii).stPoint.ptY
                                    tx1 = stRoadCntr(ii).enPoint.ptX
                                    ty1 = stRoadCntr(ii).enPoint.ptY
                                    If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                        j = 1
                                    End If
                                Next
                            End If
                            ' Falling back to the NormalVectorRC side only when the LC probe found
                            ' nothing.
                            If j = 0 Then
                                twx = textx + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 3000
                                twy = texty + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 3000
                                tx2 = textx + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 3100
                                ty2 = texty + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 3100
                                dx = textx + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 2900
                                dy = texty + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 2900
                                j = 0
                                ' Any crossing on the RC side sets j to 2, which later sends the
                                ' 5000 mark back along NormalVectorLC.
                                For ii As Integer = 0 To UBound(OrgnLine)
                                    rx1 = OrgnLine(ii).stPoint.ptX
                                    ry1 = OrgnLine(ii).stPoint.ptY
                                    tx1 = OrgnLine(ii).enPoint.ptX
                                    ty1 = OrgnLine(ii).enPoint.ptY
                                    If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                        j = 2
                                    End If
                                Next
                                If stRoadCntr IsNot Nothing Then
                                    For ii As Integer = 0 To UBound(stRoadCntr)
                                        rx1 = stRoadCntr(ii).stPoint.ptX
                                        ry1 = stRoadCntr(ii).stPoint.ptY
                                        tx1 = stRoadCntr(ii).enPoint.ptX
                                        ty1 = stRoadCntr(ii).enPoint.ptY
                                        If MyCal.JdgLineIntSec(dx, dy, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                            j = 2
                                        End If
                                    Next
                                End If
                            End If

                            ' j of 1 or 2 means a side was found; j of 0 leaves this side with
                            ' neither mark.
                            If j >= 1 Then
                                ' twx and twy hold the end on the chosen side, because the RC
                                ' block replaced them only when the LC probe had found nothing.
                                AcadArray2(0) = textx
                                AcadArray2(1) = texty
                                AcadArray2(2) = 0
                                AcadArray3(0) = twx
                                AcadArray3(1) = twy
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                                ' Ticks 2000 long at both ends of the 3000 mark, parallel to the
                                ' side.
                                rx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                                ry8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                                tx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                                ty8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                                rx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                                ry9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                                tx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                                ty9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                                AcadArray2(0) = rx8
                                AcadArray2(1) = ry8
                                AcadArray2(2) = 0
                                AcadArray3(0) = tx8
                                AcadArray3(1) = ty8
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                                AcadArray2(0) = rx9
                                AcadArray2(1) = ry9
                                AcadArray2(2) = 0
                                AcadArray3(0) = tx9
                                AcadArray3(1) = ty9
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                                ' "3000" is four characters, so its start shifts 325 along the
                                ' mark when sTextH is 250.
                                res = "3000"

                                ' HenA and HenO point from the side's midpoint out to the 3000
                                ' end.
                                HenA = twx - textx
                                HenO = twy - texty
                                textnoux = (textx + twx) / 2
                                textnouy = (texty + twy) / 2
                                unitX = MyCal.AxisToUnitC(textx, texty, twx, twy).amtX
                                unitY = MyCal.AxisToUnitC(textx, texty, twx, twy).amtY
                                normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtX
                                normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtY

                                ' Same flip and quarter-width shift as the other dimension labels.
                                If HenA <= 0 And HenO < 0 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                ElseIf HenA > 0 And HenO < 0 Then
                                    If Math.Abs(HenO / HenA) > 1 Then
                                        HenA = HenA * (-1)
                                        HenO = HenO * (-1)
                                        textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                        textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                    Else
                                        textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                        textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                    End If
                                ElseIf HenA < 0 And HenO >= 0 Then
                                    If Math.Abs(HenO / HenA) < 1 Then
                                        HenA = HenA * (-1)
                                        HenO = HenO * (-1)
                                        textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                        textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                    Else
                                        textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                        textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                    End If
                                Else
                                    textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If

                                ' Same arctangent rules as above.
                                If HenA = 0 And HenO = 0 Then
                                    Ang1 = 0
                                ElseIf HenA = 0 And HenO > 0 Then
                                    Ang1 = PI / 2
                                ElseIf HenA = 0 And HenO < 0 Then
                                    Ang1 = (PI / 2) * -1
                                ElseIf HenO = 0 And HenA > 0 Then
                                    Ang1 = 0
                                ElseIf HenO = 0 And HenA < 0 Then
                                    Ang1 = PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA)
                                    If HenO < 0 And HenA > 0 Then
                                        Ang1 = Math.Atan(HenO / HenA)
                                    ElseIf HenO < 0 And HenA < 0 Then
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    ElseIf HenO > 0 And HenA > 0 Then
                                        Ang1 = Math.Atan(HenO / HenA)
                                    ElseIf HenO > 0 And HenA < 0 Then
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    Else
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    End If
                                End If

                                AcadArray(0) = textnoux
                                AcadArray(1) = textnouy
                                acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                                PtCircle(0) = textx
                                PtCircle(1) = texty
                                PtCircle(2) = 0
                                acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                                PtCircle(0) = twx
                                PtCircle(1) = twy
                                PtCircle(2) = 0
                                acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)
                            End If

                            ' The 5000 mark is slid 2.5 text heights along the side from the 3000
                            ' mark so the two do not overlap; with sTextH 250 the slide is 625. It
                            ' starts level with the 3000 mark's outer end. It then runs 5000 along
                            ' the normal function other than the one whose probe hit.
                            tx10 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * siTxtTypeH / iScale * 2.5
                            ty10 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * siTxtTypeH / iScale * 2.5
                            ' j = 1 means the LC probe hit, so the 5000 mark runs back along
                            ' NormalVectorRC; j = 2 means the opposite. When j is 0, textx1 and
                            ' texty1 are left as they were and are not used, because the drawing
                            ' below needs j >= 1.
                            If j = 1 Then
                                textx1 = tx10 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5000
                                texty1 = ty10 + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5000
                            ElseIf j = 2 Then
                                textx1 = tx10 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5000
                                texty1 = ty10 + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5000
                            End If

                            ' The 5000 mark is drawn only when the 3000 mark was.
                            If j >= 1 Then
                                ' The line runs from the far end textx1 back to tx10, and HenA
                                ' below is measured in that same direction, from textx1 to tx10.
                                AcadArray2(0) = textx1
                                AcadArray2(1) = texty1
                                AcadArray2(2) = 0
                                AcadArray3(0) = tx10
                                AcadArray3(1) = ty10
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                                ' Ticks at both ends of the 5000 mark, parallel to the side.
                                rx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                                ry8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                                tx8 = tx10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                                ty8 = ty10 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                                rx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                                ry9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                                tx9 = textx1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                                ty9 = texty1 + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                                AcadArray2(0) = rx8
                                AcadArray2(1) = ry8
                                AcadArray2(2) = 0
                                AcadArray3(0) = tx8
                                AcadArray3(1) = ty8
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                                AcadArray2(0) = rx9
                                AcadArray2(1) = ry9
                                AcadArray2(2) = 0
                                AcadArray3(0) = tx9
                                AcadArray3(1) = ty9
                                AcadArray3(2) = 0
                                acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                                res = "5000"

                                ' Example: when the 5000 mark runs from (0, 5000) down to (0, 0),
                                ' HenA 0 and HenO -5000 take the flip branch, and the text reads
                                ' upward at π/2.
                                HenA = tx10 - textx1
                                HenO = ty10 - texty1
                                textx10 = (textx1 + tx10) / 2
                                texty10 = (texty1 + ty10) / 2
                                unitX = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtX
                                unitY = MyCal.AxisToUnitC(textx1, texty1, tx10, ty10).amtY
                                normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtX
                                normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx1, texty1, tx10, ty10)).amtY

                                ' Same flip and quarter-width shift rules, applied to the 5000
                                ' mark's own direction.
                                If HenA <= 0 And HenO < 0 Then
                                    HenA = HenA * (-1)
                                    HenO = HenO * (-1)
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                ElseIf HenA > 0 And HenO < 0 Then
                                    If Math.Abs(HenO / HenA) > 1 Then
                                        HenA = HenA * (-1)
                                        HenO = HenO * (-1)
                                        textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                        texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                    Else
                                        textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                        texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                    End If
                                ElseIf HenA < 0 And HenO >= 0 Then
                                    If Math.Abs(HenO / HenA) < 1 Then
                                        HenA = HenA * (-1)
                                        HenO = HenO * (-1)
                                        textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                        texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                                    Else
                                        textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                        texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                    End If
                                Else
                                    textx10 = textx10 + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                    texty10 = texty10 + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                                End If

                                ' Same arctangent rules as above.
                                If HenA = 0 And HenO = 0 Then
                                    Ang1 = 0
                                ElseIf HenA = 0 And HenO > 0 Then
                                    Ang1 = PI / 2
                                ElseIf HenA = 0 And HenO < 0 Then
                                    Ang1 = (PI / 2) * -1
                                ElseIf HenO = 0 And HenA > 0 Then
                                    Ang1 = 0
                                ElseIf HenO = 0 And HenA < 0 Then
                                    Ang1 = PI
                                Else
                                    Ang1 = Math.Atan(HenO / HenA)
                                    If HenO < 0 And HenA > 0 Then
                                        Ang1 = Math.Atan(HenO / HenA)
                                    ElseIf HenO < 0 And HenA < 0 Then
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    ElseIf HenO > 0 And HenA > 0 Then
                                        Ang1 = Math.Atan(HenO / HenA)
                                    ElseIf HenO > 0 And HenA < 0 Then
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    Else
                                        Ang1 = Math.Atan(HenO / HenA) + PI
                                    End If
                                End If

                                AcadArray(0) = textx10
                                AcadArray(1) = texty10
                                acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                                ' Circles mark both ends of the 5000 mark.
                                PtCircle(0) = textx1
                                PtCircle(1) = texty1
                                PtCircle(2) = 0
                                acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                                PtCircle(0) = tx10
                                PtCircle(1) = ty10
                                PtCircle(2) = 0
                                acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)
                            End If
                        End If
                    End If
                Next
            End If

            ' Exit Sub leaves the whole method, not just this block. That is harmless only while
            ' nothing follows the ER5 pass; anything added after it would be skipped whenever
            ' stLineER5 is Nothing or has a single entry.
            If stLineER5 Is Nothing Then
                Exit Sub
            End If
            ' Separate tests keep UBound from being called on Nothing, the same effect as the
            ' AndAlso gates above.
            If UBound(stLineER5) < 1 Then
                Exit Sub
            End If

            For i = 0 To UBound(stLineER5)
                rx = stLineER5(i).stPoint.ptX
                ry = stLineER5(i).stPoint.ptY
                tx = stLineER5(i).enPoint.ptX
                ty = stLineER5(i).enPoint.ptY
                ' These empty branches skip the label for all-zero sides and sides shorter than
                ' 4000, but they do not leave the loop. Such a side still reaches the
                ' distance-mark test below, so a side between 2000 and 4000 long can get a 5000
                ' mark without a label.
                If rx = 0 And ry = 0 And tx = 0 And ty = 0 Then
                ElseIf Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2) < 4000 Then
                Else
                    ' The same one-third rule as the ER3 labels, because a 5000 mark may start at
                    ' this side's midpoint.
                    If bRikauDstncWrite Then
                        divNum = 3
                    Else
                        divNum = 2
                    End If
                    HenA = tx - rx
                    HenO = ty - ry
                    textx = rx + (tx - rx) / divNum
                    texty = ry + (ty - ry) / divNum
                    unitX = MyCal.AxisToUnitC(rx, ry, tx, ty).amtX
                    unitY = MyCal.AxisToUnitC(rx, ry, tx, ty).amtY
                    normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX
                    normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY
                    ' "2階以上の延焼ライン" is ten characters, so its start moves back 10 * 325 / 2 = 1625
                    ' when sTextH is 250.
                    res = "2階以上の延焼ライン"
                    ' Same flip rules as for the ER3 labels.
                    If HenA <= 0 And HenO < 0 Then
                        HenA = HenA * (-1)
                        HenO = HenO * (-1)
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                    ElseIf HenA > 0 And HenO < 0 Then
                        If Math.Abs(HenO / HenA) > 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    ElseIf HenA < 0 And HenO >= 0 Then
                        If Math.Abs(HenO / HenA) < 1 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 - normY * sTextH * 0.2
                        Else
                            textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                            texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                        End If
                    Else
                        textx = textx + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normX * sTextH * 0.2
                        texty = texty + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 * (-1) + normY * sTextH * 0.2
                    End If

                    ' Same arctangent rules as above.
                    If HenA = 0 And HenO = 0 Then
                        Ang1 = 0
                    ElseIf HenA = 0 And HenO > 0 Then
                        Ang1 = PI / 2
                    ElseIf HenA = 0 And HenO < 0 Then
                        Ang1 = (PI / 2) * -1
                    ElseIf HenO = 0 And HenA > 0 Then
                        Ang1 = 0
                    ElseIf HenO = 0 And HenA < 0 Then
                        Ang1 = PI
                    Else
                        Ang1 = Math.Atan(HenO / HenA)
                        If HenO < 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO < 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        ElseIf HenO > 0 And HenA > 0 Then
                            Ang1 = Math.Atan(HenO / HenA)
                        ElseIf HenO > 0 And HenA < 0 Then
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA) + PI
                        End If
                    End If

                    AcadArray(0) = textx
                    AcadArray(1) = texty
                    acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)
                End If

                ' er3MidX(i) and er3MidY(i) both 0, or no such slot (the ER3 pass did not run or
                ' stLineER3 is shorter), means side i got no 3000 mark in the ER3 pass, so the 5000
                ' mark goes only on sides without one. This pairs stLineER5(i) with stLineER3(i) by
                ' index, so both arrays must list sides in the same order.
                If bRikauDstncWrite AndAlso (er3MidX Is Nothing OrElse i > UBound(er3MidX) OrElse (er3MidX(i) = 0 And er3MidY(i) = 0)) Then
                    ' Only sides longer than 2000 get the 5000 mark; the 4000 label limit above
                    ' does not apply here.
                    If Math.Sqrt((tx - rx) ^ 2 + (ty - ry) ^ 2) > 2000 Then
                        ' The 5000 mark starts at the side's true midpoint, even though the label
                        ' sits at one third when marks are on.
                        textx = (rx + tx) / 2
                        texty = (ry + ty) / 2
                        If Math.Abs(rx - tx) < 1 And Math.Abs(ry - ty) < 1 Then
                            Continue For
                        End If
                        ' Default outer end of the mark, 5000 out along NormalVectorLC, kept when
                        ' the probe below finds an OrgnLine.
                        twx = textx + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(rx, ry, tx, ty))).amtX * 5000
                        twy = texty + MyCal.NormalVectorLC(MyCal.VectorToUnitC(MyCal.AxisToVectorC(rx, ry, tx, ty))).amtY * 5000
                        tx2 = textx + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5100
                        ty2 = texty + MyCal.NormalVectorLC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5100
                        ' j is reset for each side and set only by a crossing in the loop below.
                        j = 0
                        For ii As Integer = 0 To UBound(OrgnLine)
                            rx1 = OrgnLine(ii).stPoint.ptX
                            ry1 = OrgnLine(ii).stPoint.ptY
                            tx1 = OrgnLine(ii).enPoint.ptX
                            ty1 = OrgnLine(ii).enPoint.ptY
                            ' This probe runs from the midpoint itself out to 5100, not through a
                            ' narrow window, and only OrgnLine is tested. A crossing keeps the
                            ' mark on the NormalVectorLC side. Otherwise it moves to the
                            ' NormalVectorRC side, so unlike the ER3 pass a 5000 mark is always
                            ' drawn here.
                            If MyCal.JdgLineIntSec(textx, texty, tx2, ty2, rx1, ry1, tx1, ty1) = True Then
                                j = 1
                            End If
                        Next
                        ' With no crossing the mark switches to the NormalVectorRC side. tx2 and
                        ' ty2 are not recomputed because no further probe follows.
                        If j <> 1 Then
                            twx = textx + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtX * 5000
                            twy = texty + MyCal.NormalVectorRC(MyCal.AxisToUnitC(rx, ry, tx, ty)).amtY * 5000
                        End If

                        ' The mark runs from the midpoint to whichever end was chosen.
                        AcadArray2(0) = textx
                        AcadArray2(1) = texty
                        AcadArray2(2) = 0
                        AcadArray3(0) = twx
                        AcadArray3(1) = twy
                        AcadArray3(2) = 0
                        acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                        ' Ticks 2000 long at both ends of the mark, parallel to the side.
                        rx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                        ry8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                        tx8 = twx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                        ty8 = twy + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                        rx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000
                        ry9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000
                        tx9 = textx + MyCal.AxisToUnitC(rx, ry, tx, ty).amtX * 1000 * -1
                        ty9 = texty + MyCal.AxisToUnitC(rx, ry, tx, ty).amtY * 1000 * -1
                        AcadArray2(0) = rx8
                        AcadArray2(1) = ry8
                        AcadArray2(2) = 0
                        AcadArray3(0) = tx8
                        AcadArray3(1) = ty8
                        AcadArray3(2) = 0
                        acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)
                        AcadArray2(0) = rx9
                        AcadArray2(1) = ry9
                        AcadArray2(2) = 0
                        AcadArray3(0) = tx9
                        AcadArray3(1) = ty9
                        AcadArray3(2) = 0
                        acad.ActiveDocument.ModelSpace.AddLine(AcadArray2, AcadArray3)

                        ' "5000" is four characters, so its start shifts 325 along the mark when
                        ' sTextH is 250.
                        res = "5000"

                        ' HenA and HenO follow the mark from the midpoint to its 5000 end.
                        HenA = twx - textx
                        HenO = twy - texty
                        textnoux = (textx + twx) / 2
                        textnouy = (texty + twy) / 2
                        unitX = MyCal.AxisToUnitC(textx, texty, twx, twy).amtX
                        unitY = MyCal.AxisToUnitC(textx, texty, twx, twy).amtY
                        normX = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtX
                        normY = MyCal.NormalVectorLC(MyCal.AxisToUnitC(textx, texty, twx, twy)).amtY

                        ' Same flip and quarter-width shift rules as the other dimension labels.
                        If HenA <= 0 And HenO < 0 Then
                            HenA = HenA * (-1)
                            HenO = HenO * (-1)
                            textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                            textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                        ElseIf HenA > 0 And HenO < 0 Then
                            If Math.Abs(HenO / HenA) > 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            Else
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        ElseIf HenA < 0 And HenO >= 0 Then
                            If Math.Abs(HenO / HenA) < 1 Then
                                HenA = HenA * (-1)
                                HenO = HenO * (-1)
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 - normY * sTextH * 0.2
                            Else
                                textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                                textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                            End If
                        Else
                            textnoux = textnoux + unitX * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normX * sTextH * 0.2
                            textnouy = textnouy + unitY * (Len(res.ToString) * siTxtTypeW / iScale) / 2 / 2 * (-1) + normY * sTextH * 0.2
                        End If

                        ' Same arctangent rules as above.
                        If HenA = 0 And HenO = 0 Then
                            Ang1 = 0
                        ElseIf HenA = 0 And HenO > 0 Then
                            Ang1 = PI / 2
                        ElseIf HenA = 0 And HenO < 0 Then
                            Ang1 = (PI / 2) * -1
                        ElseIf HenO = 0 And HenA > 0 Then
                            Ang1 = 0
                        ElseIf HenO = 0 And HenA < 0 Then
                            Ang1 = PI
                        Else
                            Ang1 = Math.Atan(HenO / HenA)
                            If HenO < 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO < 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            ElseIf HenO > 0 And HenA > 0 Then
                                Ang1 = Math.Atan(HenO / HenA)
                            ElseIf HenO > 0 And HenA < 0 Then
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            Else
                                Ang1 = Math.Atan(HenO / HenA) + PI
                            End If
                        End If

                        AcadArray(0) = textnoux
                        AcadArray(1) = textnouy
                        acad.ActiveDocument.ModelSpace.AddText(res, AcadArray, sTextH).Rotate(AcadArray, Ang1)

                        ' End circles of radius sTextH / 5, as for every other distance mark.
                        PtCircle(0) = textx
                        PtCircle(1) = texty
                        PtCircle(2) = 0
                        acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)

                        PtCircle(0) = twx
                        PtCircle(1) = twy
                        PtCircle(2) = 0
                        acad.ActiveDocument.ModelSpace.AddCircle(PtCircle, sTextH / 5)
                    End If
                End If
            Next
        End If

    End Sub
End Class
