''' <summary>
''' The geometry the jobs rest on, each through the project's own routine on an outline made by
''' hand (mm, clockwise with Y up, interior on the right).
''' </summary>
Public Class GeometryTests

    Private Shared Function Outline(ParamArray xy() As Double) As Line()
        Dim n = xy.Length \ 2
        Dim lines(n - 1) As Line
        For k As Integer = 0 To n - 1
            lines(k).stPoint.ptX = xy(2 * k) : lines(k).stPoint.ptY = xy(2 * k + 1)
            lines(k).enPoint.ptX = xy((2 * k + 2) Mod (2 * n)) : lines(k).enPoint.ptY = xy((2 * k + 3) Mod (2 * n))
        Next
        Return lines
    End Function

    Private Shared ReadOnly Rect As Line() = Outline(10000, 10000, 10000, 18000, 20000, 18000, 20000, 10000)

    Private Shared Function Text(lines As IEnumerable(Of Line)) As String()
        Return lines.Where(Function(l) l.stPoint.ptX <> 0 Or l.stPoint.ptY <> 0).
            Select(Function(l) $"{l.stPoint.ptX} {l.stPoint.ptY} {l.enPoint.ptX} {l.enPoint.ptY}").ToArray()
    End Function

    <Fact>
    Public Sub SetbackRingOfRectangleAndLShape()
        iLine = Rect.Clone()
        SetBckDst = 1000
        ModelWork2.OffsetMake()
        Assert.Equal(48.0, OffSqr, 6)
        Assert.Equal({"11000 11000 11000 17000", "11000 17000 19000 17000", "19000 17000 19000 11000", "19000 11000 11000 11000"}, Text(lnLst))
        iLine = Outline(10000, 10000, 10000, 20000, 15000, 20000, 15000, 15000, 20000, 15000, 20000, 10000)
        ModelWork2.OffsetMake()
        Assert.Equal({"11000 11000 11000 19000", "11000 19000 14000 19000", "14000 19000 14000 14000", "14000 14000 19000 14000",
                      "19000 14000 19000 11000", "19000 11000 11000 11000"}, Text(lnLst))
    End Sub

    <Fact>
    Public Sub SetbackCheckAndPointInPolygon()
        SetBckDst = 1000
        Assert.True(ChckWork.ChckLine(Rect.Clone()))
        SetBckDst = 5000
        Assert.False(ChckWork.ChckLine(Rect.Clone()))
        ' A bottom side drawn in twelve pieces is still being joined in the last pass.
        SetBckDst = 1000
        Dim Bottom = Enumerable.Range(0, 12).SelectMany(Function(t) {22000.0 - 1000 * t, 10000})
        Assert.True(ChckWork.ChckLine(Outline(New Double() {10000, 10000, 10000, 18000, 22000, 18000}.Concat(Bottom).ToArray())))
        Assert.True(ChckWork.JdgPntInPoly(Rect.Clone(), 15000, 12000))
        Assert.True(ChckWork.JdgPntInPoly(Rect.Clone(), 20000, 12000))
        Assert.False(ChckWork.JdgPntInPoly(Rect.Clone(), 25000, 12000))
    End Sub

    <Fact>
    Public Sub TriangulationOfTwoPointsStopsAtItsMessage()
        Dim Two(1) As Point
        Two(1).ptX = 10000
        Using Answer As New MessageAnswer
            ModelWork2.SansyaMain(Two)
            ' The quit that Application.Exit posts is taken here, as the program's own loop would.
            Application.DoEvents()
            Assert.Contains(Answer.Texts, Function(t) t.Contains("入力点が不足しています"))
        End Using
    End Sub

    <Fact>
    Public Sub NeighbourRangeLiesOutsideEachEdge()
        iLine = Rect.Clone()
        KinrinDst = 5000
        Call New ModelWork().KinrinAreaMake()
        Dim Range = Text(Kinrin)
        For Each l In {"5000 10000 5000 18000", "10000 23000 20000 23000", "25000 18000 25000 10000", "20000 5000 10000 5000"}
            Assert.Contains(l, Range)
        Next
        ' Corners stay open for the arcs round the site's vertices.
        For j As Integer = 0 To UBound(Kinrin)
            Assert.NotEqual(Kinrin(j).enPoint, Kinrin((j + 1) Mod Kinrin.Length).stPoint)
        Next
    End Sub

    <Fact>
    Public Sub FireSpreadAndMeasurementLinesOfAPlainSite()
        stLineC2 = Rect.Clone()
        iLine2 = Rect.Clone()
        dLoadWide2 = {1, 1, 1, 1}
        Dim mw As New ModelWork
        Using Answer As New MessageAnswer
            mw.Ensyousen()
            ' The 5 m lines from both long sides would cross in an 8 m deep site.
            Assert.Contains(Answer.Texts, Function(t) t.Contains("5ｍ延焼線を描画できません"))
        End Using
        Assert.Equal({"13000 13000 13000 15000", "13000 15000 17000 15000", "17000 15000 17000 13000", "17000 13000 13000 13000"},
                     Text(stLineER3.Where(Function(l) Not l.stPoint.Equals(l.enPoint))))
        stLineC2 = Rect.Clone()
        mw.Sokuteisen()
        Assert.Contains("5000 10000 5000 18000", Text(stLine5))
        Assert.Contains("20000 0 10000 0", Text(stLine10))
    End Sub

End Class
