''' <summary>
''' The jobs TextOut and AcadOut draw, run through the main window's buttons on a 20000 × 15000
''' site whose bottom line is a road.
''' </summary>
Public Class JobTests

    Private Function RunJob(FarY As Double, Setup As Action(Of Form4), Button As Func(Of Form4, Button),
                            Optional Answer As MessageAnswer = Nothing, Optional Segments() As String = Nothing) As String
        Return Press(If(Segments, RoadSite), Sub(f)
                                                 MarkRoad(f, 4, 0, FarY, 40000, FarY)
                                                 Setup(f)
                                             End Sub, Button, Answer)
    End Function

    <Fact>
    Public Sub MeasurementLinesClosed()
        RunJob(4000, Sub(f) f.CheckBoxMinashiLine.Checked = True, Function(f) f.ButtonSokutei)
        Dim r = Records()
        ' The ninth to twelfth records must match these settings, and the output must end with
        ' "#".
        Assert.Equal({"lg0", "ly0", "lc1", "lt1"}, r.Skip(8).Take(4))
        Assert.Equal("#", r.Last())
        ' The deemed line on the road side is the road's centre, 3000 out; 5 m and 10 m beyond it.
        Assert.Contains("30000 2000 10000 2000", r)
        Assert.Contains("30000 -3000 10000 -3000", r)
        ' Five metres beyond the top side at y 25000 and ten metres beyond the right side at x
        ' 30000.
        Assert.Contains("10000 30000 30000 30000", r)
        Assert.Contains("40000 25000 40000 10000", r)
        ' A quarter arc of radius 5000 from −90° to 0° round the road-centre point closes the 5 m
        ' lines at the road corner.
        Assert.Contains("ci 30000 7000 5000 -90 0", r)
        Assert.Contains("ci 10000 25000 10000 90 180", r)
        Assert.Contains("ch 20000 2000 -20000 0 ""5m", r)
        Assert.Contains("ch 20000 -3000 -20000 0 ""10m", r)
        ' Records between "lt6" and the next "lt1" are the dashed part, which holds the road
        ' centre at y 7000.
        Dim Dashed = r.SkipWhile(Function(s) s <> "lt6").Skip(1).TakeWhile(Function(s) s <> "lt1").ToArray()
        Assert.Contains("30000 7000 10000 7000", Dashed)
    End Sub

    <Fact>
    Public Sub DeemedLineOfAWideRoadLies5mInFromItsFarSide()
        ' With the far side at −4000, the deemed line lies at −4000 + 5000 = 1000 and the 5 m line
        ' at −4000.
        RunJob(-4000, Sub(f) f.CheckBoxMinashiLine.Checked = True, Function(f) f.ButtonSokutei)
        Dim r = Records()
        Assert.Contains("30000 1000 10000 1000", r)
        Assert.Contains("30000 -4000 10000 -4000", r)
        Assert.Contains("ci 30000 1000 5000 -90 0", r)
    End Sub

    <Fact>
    Public Sub MeasurementLinesDivergingOnTheRoadSide()
        RunJob(4000, Sub(f) f.CheckBoxHeisa.Checked = False, Function(f) f.ButtonSokutei)
        Dim r = Records()
        Assert.Contains("30000 2000 10000 2000", r)
        ' No closing arcs round the road corners: the lines fan out from them towards the far side.
        Assert.DoesNotContain(r, Function(s) s.StartsWith("ci 30000 7000"))
        ' The lines leave the road corner (30000, 2000) heading outward, to x 30418.9.
        Assert.Contains(r, Function(s) s.StartsWith("30000 2000 30418.9"))
        Assert.Contains(r, Function(s) s.StartsWith("10000 -3000 9319.4"))
        Assert.Contains("ci 10000 25000 5000 90 180", r)
    End Sub

    <Fact>
    Public Sub FireSpreadLinesFromTheRoadCentre()
        RunJob(4000, Sub(f) f.CheckBoxMinashiLine.Checked = False, Function(f) f.ButtonEnsyou)
        Dim r = Records()
        ' 3 m and 5 m inside the site, measured from the road centre (y 7000) on the road side.
        For Each l In {"13000 10000 13000 22000", "13000 22000 27000 22000", "27000 10000 13000 10000",
                       "15000 12000 15000 20000", "15000 20000 25000 20000", "25000 12000 15000 12000"}
            Assert.Contains(l, r)
        Next
        Assert.Contains(r, Function(s) s.EndsWith("""1階の延焼ライン"))
        Assert.Contains(r, Function(s) s.EndsWith("""2階以上の延焼ライン"))
    End Sub

    <Fact>
    Public Sub SiteTooSmallForThe5mFireLine()
        Using Answer As New MessageAnswer
            ' In this 4000-deep site, the 3 m line from the top side lies at 14000 − 3000 = 11000,
            ' and it runs from 10000 + 3000 to 30000 − 3000.
            RunJob(4000, Sub(f)
                         End Sub, Function(f) f.ButtonEnsyou, Answer,
                   {"10000 10000 10000 14000", "10000 14000 30000 14000", "30000 14000 30000 10000", "30000 10000 10000 10000", "0 4000 40000 4000"})
            Assert.Contains(Answer.Texts, Function(t) t.Contains("5ｍ延焼線を描画できません"))
        End Using
        Dim r = Records()
        Assert.Contains("13000 11000 27000 11000", r)
        ' When the 5 m line cannot be drawn, its label is left out as well.
        Assert.DoesNotContain(r, Function(s) s.EndsWith("""2階以上の延焼ライン"))
    End Sub

    <Fact>
    Public Sub MeasurementLinesInAutoCAD()
        Dim Printed = RunJob(4000, Sub(f) f.RadioButtonAcad.Checked = True, Function(f) f.ButtonSokutei)
        Assert.Contains("LINE 30000,2000 -> 10000,2000", Printed)
        Assert.Contains("LINE 30000,-3000 -> 10000,-3000", Printed)
        ' The angles are in radians: 4.712 is −90° taken as 270°, and 1.571..3.142 is 90°..180°.
        ' The text sits 50 below its line (2000 → 1950).
        Assert.Contains("ARC c=30000,7000 r=5000 a=4.712..0.000", Printed)
        Assert.Contains("ARC c=10000,25000 r=10000 a=1.571..3.142", Printed)
        Assert.Contains("TEXT ""5m"" at 20000,1950 h=250", Printed)
        Assert.Contains("TEXT ""10m"" at 20000,-3050 h=250", Printed)
    End Sub

End Class
