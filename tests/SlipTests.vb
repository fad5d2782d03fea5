Imports System.IO

''' <summary>
''' Slips seen to give a wrong result, each run through the main window's job.
''' </summary>
Public Class SlipTests

    ''' <summary>The line type in force where the record is written.</summary>
    Private Function LtAt(Recs() As String, Rec As String) As String
        Return Recs.Take(Array.IndexOf(Recs, Rec)).Last(Function(r) r.StartsWith("lt"))
    End Function

    ''' <summary>
    ''' A flag lot 10 m deep whose last line is the 2 m end of its pole: a 6 m setback leaves
    ''' nothing, whichever line comes last.
    ''' </summary>
    <Fact>
    Public Sub SetbackChecksTheLastOffsetLineForReversal()
        Press({"19000 10000 19000 15000", "19000 15000 10000 15000", "10000 15000 10000 25000", "10000 25000 30000 25000",
               "30000 25000 30000 15000", "30000 15000 21000 15000", "21000 15000 21000 10000", "21000 10000 19000 10000"},
              Sub(f) f.TextBoxSetBckDst.Text = "6000", Function(f) f.ButtonSetback)
        Assert.DoesNotContain(Records(), Function(r) r.Split(" "c).Length = 4 AndAlso r.Split(" "c).All(AddressOf IsNumeric))
    End Sub

    ''' <summary>
    ''' A 14-line site with three teeth and an 8 m road below: the 3 m lines beside the two road
    ''' connectors (the 14th and the 16th 3 m line) are both cut at the site.
    ''' </summary>
    <Fact>
    Public Sub FireLinesAreAllClippedToTheSite()
        Press({"10000 10000 10000 30000", "10000 30000 20000 30000", "20000 30000 20000 36000", "20000 36000 30000 36000",
               "30000 36000 30000 30000", "30000 30000 40000 30000", "40000 30000 40000 36000", "40000 36000 50000 36000",
               "50000 36000 50000 30000", "50000 30000 60000 30000", "60000 30000 60000 36000", "60000 36000 70000 36000",
               "70000 36000 70000 10000", "70000 10000 10000 10000"},
              Sub(f) MarkRoad(f, 14, 0, 2000, 80000, 2000), Function(f) f.ButtonEnsyou)
        Dim Recs = Records()
        Assert.Contains("13000 10000 13000 10000", Recs)
        Assert.Contains("67000 10000 67000 10000", Recs)
        Assert.DoesNotContain("67000 10000 67000 9000", Recs)
    End Sub

    ''' <summary>
    ''' Two lots joined by a 6 m neck: the best rotation has 3 m lines only, so no 5 m lines of
    ''' an earlier rotation are drawn, and the warning is shown.
    ''' </summary>
    <Fact>
    Public Sub FireLinesTakeNo5mSetFromAnOlderRotation()
        Using Answer As New MessageAnswer
            Press({"35000 20000 35000 26000", "35000 26000 46000 26000", "46000 26000 46000 10000", "46000 10000 35000 10000",
                   "35000 10000 35000 14000", "35000 14000 26000 14000", "26000 14000 26000 10000", "26000 10000 10000 10000",
                   "10000 10000 10000 27000", "10000 27000 26000 27000", "26000 27000 26000 20000", "26000 20000 35000 20000"},
                  Sub(f)
                  End Sub, Function(f) f.ButtonEnsyou, Answer)
            Assert.Contains("13000 13000 13000 24000", Records())
            Assert.DoesNotContain("41000 21000 41000 15000", Records())
            Assert.Contains(Answer.Texts, Function(t) t.Contains("5ｍ延焼線を描画できません"))
        End Using
    End Sub

    ''' <summary>
    ''' An L-shaped site with a slanting road in its inner corner: the road's deemed line crosses
    ''' the side of the lower part and is drawn from that crossing on.
    ''' </summary>
    <Fact>
    Public Sub DeemedLineStartsWhereItCrossesAnEarlierLine()
        Press({"10000 10000 10000 25000", "10000 25000 30000 25000", "30000 25000 30000 5000", "30000 5000 22000 5000",
               "22000 5000 22000 10000", "22000 10000 10000 10000", "23000 3300 0 1000"},
              Sub(f)
                  MarkRoad(f, 6, 23000, 3300, 0, 1000)
                  f.CheckBoxMinashiLine.Checked = True
              End Sub, Function(f) f.ButtonSokutei)
        Assert.Contains(Records(), Function(r) r.StartsWith("22000 6616.9"))
    End Sub

    ''' <summary>
    ''' Two roads, the second one's far side drawn at right angles to its boundary line: its centre
    ''' line is its own, not the first road's drawn again.
    ''' </summary>
    <Fact>
    Public Sub RoadCentreOfASquareFarSideIsNotTheRoadBefore()
        Press({"10000 10000 10000 25000", "10000 25000 30000 25000", "30000 25000 30000 10000", "30000 10000 10000 10000",
               "0 31000 40000 31000", "20000 4000 20000 -2000"},
              Sub(f)
                  MarkRoad(f, 2, 0, 31000, 40000, 31000)
                  MarkRoad(f, 4, 20000, 4000, 20000, -2000)
                  f.CheckBoxRoadCntr.Checked = True
              End Sub, Function(f) f.ButtonSokutei)
        Assert.Single(Records(), "10000 28000 30000 28000")
    End Sub

    <Fact>
    Public Sub SetbackLinesKeepTheirLineTypeAfterAShortOne()
        WriteJwc("10000 10000 10000 25000", "10000 25000 28500 25000", "28500 25000 28500 23500",
                 "28500 23500 30000 23500", "30000 23500 30000 10000", "30000 10000 10000 10000")
        File.WriteAllLines(sFilePathJ, File.ReadAllLines(sFilePathJ).Select(Function(l) If(l = "lt1", "lt2", l)))
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                f.CheckBoxRikauLine.Checked = True
                f.ButtonSetback.PerformClick()
            End Using
        End Using
        Dim Recs = Records()
        Assert.Equal("lt2", LtAt(Recs, "11000 24000 27500 24000"))
        Assert.Equal("lt2", LtAt(Recs, "29000 22500 29000 11000"))
    End Sub

End Class
