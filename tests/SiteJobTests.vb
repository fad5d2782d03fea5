''' <summary>
''' The jobs TextOut2 and AcadOut2 draw, on a 20000 × 15000 site with a corner cut and a road 6 m
''' wide below its bottom line.
''' </summary>
Public Class SiteJobTests

    ''' <summary>
    ''' Five boundary lines run clockwise from the lower left corner, and the third is the 2000 ×
    ''' 2000 corner cut. The sixth is the road's far side at y 4000, which is 6000 below the bottom
    ''' line at y 10000.
    ''' </summary>
    Private ReadOnly CornerSite As String() = {"10000 10000 10000 25000", "10000 25000 28000 25000", "28000 25000 30000 23000",
                                               "30000 23000 30000 10000", "30000 10000 10000 10000", "0 4000 40000 4000"}

    Private Function RunJob(Setup As Action(Of Form4), Button As Func(Of Form4, Button), Optional Answer As MessageAnswer = Nothing) As String
        Return Press(CornerSite, Sub(f)
                                     MarkRoad(f, 5, 0, 4000, 40000, 4000)
                                     f.NumericUpDownLine.Value = 3
                                     f.ButtonSumikiri.PerformClick()
                                     Setup(f)
                                 End Sub, Button, Answer)
    End Function

    <Fact>
    Public Sub WallSetbackSingle()
        RunJob(Sub(f) f.CheckBoxRikauLine.Checked = True, Function(f) f.ButtonSetback)
        Dim r = Records()
        ' The corner piece's start comes from offsetting x+y=53000 inward by 1000·√2, which gives
        ' x+y=51585.786; at y 24000 that puts x at 27585.786.
        For Each l In {"11000 11000 11000 24000", "11000 24000 27585.7864376269 24000", "27585.7864376269 24000 29000 22585.7864376269",
                       "29000 22585.7864376269 29000 11000", "29000 11000 11000 11000", "ch 19000 11000 18000 0 ""壁面後退線"}
            Assert.Contains(l, r)
        Next
        ' The 2000 long corner piece carries no label.
        Assert.Equal(4, r.Count(Function(s) s.EndsWith("""壁面後退線")))
        ' Press writes a new file, so Records holds only this second run's lines.
        RunJob(Sub(f) f.TextBoxSetBckRate.Text = "12.5", Function(f) f.ButtonSetback)
        Assert.Contains("ch 18200 11000 18000 0 ""12.5% 後退線", Records())
    End Sub

    <Fact>
    Public Sub WallSetbackStepped()
        ' Answer is passed in rather than owned by Press, so the recorded box texts outlive the
        ' call.
        Using Answer As New MessageAnswer
            RunJob(Sub(f)
                       f.CheckBoxSetBckRpt.Checked = True
                       f.CheckBoxRikauLine.Checked = True
                   End Sub, Function(f) f.ButtonSetback, Answer)
            ' The rings stop at 8 m, the first distance that leaves no ring.
            Assert.Equal(8000, SetBckDst)
            Assert.Contains("エラー:有効な領域を算出できません。", Answer.Texts)
        End Using
        Dim r = Records()
        For d As Integer = 1 To 7
            ' Each ring's bottom line lies d m above y 10000. For d=1 that is "29000 11000 11000
            ' 11000", and for d=7 it is "23000 17000 17000 17000". The site is 15000 high, so no
            ' ring survives at 8 m.
            Assert.Contains($"{29000 - d * 1000 + 1000} {10000 + d * 1000} {10000 + d * 1000} {10000 + d * 1000}", r)
            Assert.Contains(r, Function(s) s.EndsWith($"""{d}m"))
        Next
        Assert.DoesNotContain(r, Function(s) s.EndsWith("""8m"))
        ' The file still ends with the lt1 reset and the # record after the failed ring.
        Assert.Equal({"lt1", "#"}, r.Skip(r.Length - 2))
    End Sub

    <Fact>
    Public Sub NeighbourRangeWithFill()
        RunJob(Sub(f)
                   f.CheckBoxClr.Checked = True
                   f.TextBoxClrStr.Text = "#80c0ff"
               End Sub, Function(f) f.ButtonKinrin)
        Dim r = Records()
        For Each l In {"5000 10000 5000 25000", "10000 30000 28000 30000", "35000 23000 35000 10000", "30000 5000 10000 5000",
                       "ci 30000 10000 5000 -90 0", "ci 10000 25000 5000 90 180", "ch 19200 5000 20000 0 ""近隣範囲",
                       "lc10 #80c0ff", "sc 30000 10000 5000 1 0 -1.5707963267949 1.5707963267949 5"}
            Assert.Contains(l, r)
        Next
        ' The range lines take the line colour read from jwc_temp.txt again.
        Assert.Equal("lc1", r(Array.IndexOf(r, "5000 10000 5000 25000") - 1))
        ' The fill's triangles lie in the band between the site and the range.
        Dim Tri = r.Where(Function(s) s.StartsWith("sl ")).Select(Function(s) s.Split(" "c).Skip(1).Select(AddressOf Val).ToArray()).ToArray()
        Assert.True(Tri.Length >= 10)
        For Each t In Tri
            Dim cx = (t(0) + t(2) + t(4)) / 3, cy = (t(1) + t(3) + t(5)) / 3
            ' A triangle's centroid must fall outside the site's bounding box but inside the box
            ' 5000 beyond it.
            Assert.False(cx > 10000 And cx < 30000 And cy > 10000 And cy < 25000)
            Assert.True(cx > 5000 And cx < 35000 And cy > 5000 And cy < 30000)
        Next
    End Sub

    <Fact>
    Public Sub SiteLabels()
        RunJob(Sub(f)
                   f.CheckBoxKyoukai.Checked = True
                   f.CheckBoxSiteSum.Checked = True
                   f.CheckBoxSitePnt.Checked = True
               End Sub, Function(f) f.ButtonSetback)
        Dim r = Records()
        For Each l In {"ch 19800 18600 0 0 ""敷地面積：298.00㎡ ", "ch 10000 15800 0 15000 ""隣地境界線 15,000", "ch 17300 25000 18000 0 ""隣地境界線 18,000",
                       "ch 18300 10000 20000 0 ""道路境界線 20,000", "ch 28646.4466094067 24353.5533905933 2000 -2000 ""2,828", "ci 30000 23000 150 0 360"}
            Assert.Contains(l, r)
        Next
    End Sub

    <Fact>
    Public Sub JwOutputAfterAutoCADKeepsTheJwTextSizes()
        ' ButtonKinrin runs in AutoCAD mode first, then the output switches back to Jw_cad. The
        ' expected label is the same as in SiteLabels.
        RunJob(Sub(f)
                   f.CheckBoxSiteSum.Checked = True
                   f.RadioButtonAcad.Checked = True
                   f.ButtonKinrin.PerformClick()
                   f.RadioButtonJw.Checked = True
               End Sub, Function(f) f.ButtonSetback)
        Assert.Contains("ch 19800 18600 0 0 ""敷地面積：298.00㎡ ", Records())
    End Sub

    <Fact>
    Public Sub NeighbourRangeInAutoCAD()
        Dim Printed = RunJob(Sub(f) f.RadioButtonAcad.Checked = True, Function(f) f.ButtonKinrin)
        ' Printed is the console text Press captured while the button ran.
        Assert.Contains("LINE 30000,5000 -> 10000,5000", Printed)
        ' The arc runs from 3π/2 to 0 radians, the quarter circle below and right of corner
        ' 30000,10000.
        Assert.Contains("ARC c=30000,10000 r=5000 a=4.712..0.000", Printed)
        Assert.Contains("TEXT ""近隣範囲"" at 19350,5050 h=250", Printed)
    End Sub

End Class
