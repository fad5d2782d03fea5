''' <summary>
''' Tests that drive the main window over a drawing written by WriteJwc beforehand and started
''' through StartForm, then check the shared site state it leaves behind (iLine, iBorder,
''' stRoadType, TotalCnt) and the enabled buttons. A MessageAnswer wraps each form so that the texts
''' of the messages shown can be checked.
''' </summary>
Public Class Form4Tests

    <Fact>
    Public Sub MainWindowReadsTheSiteClockwise()
        WriteJwc("0 0 20000 0", "20000 0 20000 15000", "20000 15000 0 15000", "0 15000 0 0", "-5000 -6000 25000 -6000", "-5000 0 -5000 15000")
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                Assert.NotNull(f.PictureBox1.Image)
                Assert.NotNull(f.SaveFileDialog1)
                ' Only four of the six segments are kept as the outline; the two lines lying
                ' outside the rectangle are left out.
                Assert.Equal(3, UBound(iLine))
                ' The test takes a negative AreaCal result to mean the outline runs clockwise.
                Assert.True(ChckWork.AreaCal(iLine) < 0)
                For k As Integer = 0 To 3
                    ' Each side ends where the next begins; Mod 4 wraps the last side back onto
                    ' the first.
                    Assert.Equal(iLine((k + 1) Mod 4).stPoint, iLine(k).enPoint)
                Next
                Assert.Equal({1, 1, 1, 1}, iBorder)
                Assert.True(f.ButtonSokutei.Enabled)
            End Using
            ' Answer outlives the form, so the texts it collected can still be checked after the
            ' form is disposed.
            Assert.Contains(Answer.Texts, Function(t) t.Contains("閉じた領域が見つかりました"))
        End Using
    End Sub

    <Fact>
    Public Sub MarkingRoadsAndCornerCuts()
        WriteJwc(RoadSite)
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                ' Line 2 runs from (10000, 25000) to (30000, 25000); its far side is picked the other way.
                MarkRoad(f, 2, 40000, 31000, 0, 31000)
                ' TotalCnt follows the upper bound of stRoadType: 0 with one road, then -1 once
                ' ButtonRinchi clears it.
                Assert.Equal(0, TotalCnt)
                Assert.Equal(1, stRoadType(0).iBrdNum)
                Assert.Equal(-1, stRoadType(0).iBrdLapNum)
                ' The far side was picked from x 40000 to x 0 but is stored from 0 to 40000.
                Assert.Equal(0.0, stRoadType(0).StPoint.ptX)
                Assert.Equal(40000.0, stRoadType(0).EnPoint.ptX)
                Assert.Equal({1, 2, 1, 1}, iBorder)
                f.ButtonRinchi.PerformClick()
                Assert.Equal(-1, TotalCnt)
                Assert.Empty(stRoadType)
                ' The spin box counts lines from 1, so the value 3 sets iBorder(2) to the
                ' corner-cut code 3.
                f.NumericUpDownLine.Value = 3
                f.ButtonSumikiri.PerformClick()
                Assert.Equal({1, 1, 3, 1}, iBorder)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PickedPointsAreTakenInMillimetres()
        WriteJwc(RoadSite)
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                ' Converts a point in mm to picture coordinates and raises the control's protected
                ' OnMouseDown through reflection, as a real click would.
                Dim Click = Sub(x As Double, y As Double)
                                Dim px, py As Double
                                f.MyPictureBoxDraw.HenkanR(x, y, px, py)
                                Dim Down = GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                Down.Invoke(f.PictureBox1, {New MouseEventArgs(MouseButtons.Left, 1, CInt(px), CInt(py), 0)})
                            End Sub
                Click(0, 4000)
                Click(40000, 4000)
                Assert.Equal(2, f.PickCnt)
                Dim Scl As Integer
                f.MyPictureBoxDraw.FlgScl(Scl)
                ' Pixels are rounded to whole numbers, so a picked point may differ from the
                ' clicked one by up to one FlgScl step.
                Assert.InRange(stRoadPnt(0).ptX, -Scl, Scl)
                Assert.InRange(stRoadPnt(1).ptY, 4000 - Scl, 4000 + Scl)
                Click(20000, 20000)
                ' The third pick starts a new count at 1.
                Assert.Equal(1, f.PickCnt)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LinesThatCloseNoOutlineLeaveTheJobsUnavailable()
        WriteJwc("0 0 20000 0", "20000 0 20000 15000", "-5000 -6000 25000 -6000")
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                Assert.NotNull(f.PictureBox1.Image)
                Assert.False(f.ButtonSokutei.Enabled)
                Assert.False(f.ButtonKinrin.Enabled)
                ' Excel import stays available even when no outline is found.
                Assert.True(f.ButtonExcelRead.Enabled)
            End Using
        End Using
    End Sub

End Class
