Public Class Form4Tests

    <Fact>
    Public Sub MainWindowReadsTheSiteClockwise()
        WriteJwc("0 0 20000 0", "20000 0 20000 15000", "20000 15000 0 15000", "0 15000 0 0", "-5000 -6000 25000 -6000", "-5000 0 -5000 15000")
        Using Answer As New MessageAnswer
            Using f = StartForm(Answer)
                Assert.NotNull(f.PictureBox1.Image)
                Assert.NotNull(f.SaveFileDialog1)
                Assert.Equal(3, UBound(iLine))
                Assert.True(ChckWork.AreaCal(iLine) < 0)
                For k As Integer = 0 To 3
                    Assert.Equal(iLine((k + 1) Mod 4).stPoint, iLine(k).enPoint)
                Next
                Assert.Equal({1, 1, 1, 1}, iBorder)
                Assert.True(f.ButtonSokutei.Enabled)
            End Using
            Assert.Contains(Answer.Texts, Function(t) t.Contains("閉じた領域が見つかりました"))
        End Using
    End Sub

End Class
