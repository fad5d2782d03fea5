Imports System.IO

''' <summary>
''' Issue 8: slips seen to give a wrong result, each run through the main window's job.
''' </summary>
Public Class SlipTests

    ''' <summary>Runs the job with standard output caught (the AutoCAD stand-in prints there).</summary>
    Private Function AcadLines(Job As Action) As String()
        Dim Saved = Console.Out
        Dim Caught As New StringWriter
        Console.SetOut(Caught)
        Try
            Job()
        Finally
            Console.SetOut(Saved)
        End Try
        Return Caught.ToString().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.TrimEnd(vbCr)).ToArray()
    End Function

    ''' <summary>The line type in force where the record is written.</summary>
    Private Function LtAt(Recs() As String, Rec As String) As String
        Return Recs.Take(Array.IndexOf(Recs, Rec)).Last(Function(r) r.StartsWith("lt"))
    End Function

    <Fact>
    Public Sub RoadWidthsShownAfterAcadMeasurementLines()
        WriteJwc(RoadSite)
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                MarkRoad(f, 4, 0, 4000, 40000, 4000)
                f.RadioButtonAcad.Checked = True
                f.PictureBox1.Image = Nothing
                Dim Out = AcadLines(Sub() f.ButtonSokutei.PerformClick())
                Assert.Contains("LINE 30000,2000 -> 10000,2000 lt=ByLayer", Out)
                Assert.NotNull(f.PictureBox1.Image)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SteppedSetbackStopsWhenTheRingsVanish()
        WriteJwc(RoadSite)
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                f.CheckBoxSetBckRpt.Checked = True
                f.TextBoxStbckRptDst.Text = "1000"
                f.ButtonSetback.PerformClick()
            End Using
            Assert.Contains("17000 18000 23000 18000", Records())
            Assert.Equal(8000, SetBckDst)
            Assert.Contains("エラー:有効な領域を算出できません。", Answer.Texts)
        End Using
    End Sub

    ''' <summary>
    ''' A flag lot 10 m deep whose last line is the 2 m end of its pole: a 6 m setback leaves
    ''' nothing, whichever line comes last.
    ''' </summary>
    <Fact>
    Public Sub SetbackChecksTheLastOffsetLineForReversal()
        WriteJwc("19000 10000 19000 15000", "19000 15000 10000 15000", "10000 15000 10000 25000", "10000 25000 30000 25000",
                 "30000 25000 30000 15000", "30000 15000 21000 15000", "21000 15000 21000 10000", "21000 10000 19000 10000")
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                f.TextBoxSetBckDst.Text = "6000"
                f.ButtonSetback.PerformClick()
            End Using
        End Using
        Assert.DoesNotContain(Records(), Function(r) r.Split(" "c).Length = 4 AndAlso r.Split(" "c).All(AddressOf IsNumeric))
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
