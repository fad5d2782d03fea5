''' <summary>
''' The main window. Jw_cad starts the program with jwc_temp.txt in the current folder; the site
''' read from it (or from Excel) is kept in pristine copies, and every job starts from them, since
''' RoadWide, the join routines and OffsetMake rewrite iLine and stRoadType.
''' </summary>
Public Class Form4

    Private MyModelWork As New ModelWork
    ''' <summary>
    ''' Field initialisers run in declaration order, so MyModelWork must stay declared above the two
    ''' fields that read from it; moving it below would leave it Nothing when NewTextWork and
    ''' MyPictureBoxDraw are read.
    ''' </summary>
    Private MyTextWork As TextWork = MyModelWork.NewTextWork
    Friend MyPictureBoxDraw As PictureBoxDraw = MyModelWork.MyPictureBoxDraw
    Private MyExcelWork As New ExcelWork

    ''' <summary>
    ''' Only KeepPristine writes these copies, and only Restore and BorderMark use them. iLineP
    ''' stays Nothing until a site has been read, which JobsEnable and ViewDraw test.
    ''' </summary>
    Private iLineP() As Line
    Private iBorderP() As Integer
    Private stRoadTypeP() As RoadType
    Private stVolPntP() As Point

    ''' <summary>
    ''' The count of road points picked so far: 0, 1 or 2. A left click while it is 2 starts a new
    ''' pair.
    ''' </summary>
    Friend PickCnt As Integer
    ''' <summary>
    ''' The last mouse position during a right-button drag, so each move pans only by the distance
    ''' since the previous event.
    ''' </summary>
    Private DragPnt As System.Drawing.Point

    Private Sub Form4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        MyPictureBoxDraw.MyPictureBox = PictureBox1
        MyTextWork.TextIn()
        ' The Cng settings start out equal to what TextIn read, before TextOprtn runs.
        sCngLayerG = sLayerG
        sCngLayerY = sLayerY
        iCngLnType = iLnType
        iCngLtType = iLtType
        iCngTxtType = iTxtType
        MyTextWork.TextOprtn()

        ' stVolPnt gets a one-element array here, so it is not Nothing even when no site polyline
        ' is read in this handler.
        ReDim stVolPnt(0)
        If OnlySiteFlg = 1 Then
            ' The site lies on the right of every line: clockwise with Y up.
            Dim pnts() As Point = stPolylineRng.Clone()
            ' The points are cloned first, so reversing them leaves stPolylineRng in its old
            ' order. A positive AreaCal result reverses the order before any line is built.
            If ChckWork.AreaCal(LinesOf(pnts)) > 0 Then Array.Reverse(pnts)
            iLine = LinesOf(pnts)
            stVolPnt = pnts
            ' Every line starts as kind 1, the same kind ButtonRinchi sets.
            iBorder = Enumerable.Repeat(1, iLine.Length).ToArray()
            ' An empty array rather than Nothing, so Clone, Where and Append work, and Restore
            ' sets TotalCnt to -1.
            ReDim stRoadType(-1)
            KeepPristine()
        End If
        JobsEnable()
        MyPictureBoxDraw.PositionMake()
        ViewDraw()
    End Sub

    ''' <summary>
    ''' Joins consecutive points without wrapping round: 5 points give 4 lines, where line i runs
    ''' from pnts(i) to pnts(i + 1). A single point gives an empty array.
    ''' </summary>
    Private Function LinesOf(pnts() As Point) As Line()
        Dim lines(UBound(pnts) - 1) As Line
        For i As Integer = 0 To UBound(lines)
            lines(i).stPoint = pnts(i)
            lines(i).enPoint = pnts(i + 1)
        Next
        Return lines
    End Function

    Private Sub KeepPristine()
        ' Clone gives new arrays, so a job's rewriting of the working arrays does not reach these
        ' copies.
        iLineP = iLine.Clone()
        iBorderP = iBorder.Clone()
        stRoadTypeP = stRoadType.Clone()
        stVolPntP = stVolPnt.Clone()
    End Sub

    Private Sub Restore()
        iLine = iLineP.Clone()
        iBorder = iBorderP.Clone()
        stRoadType = stRoadTypeP.Clone()
        stVolPnt = stVolPntP.Clone()
        ' TotalCnt becomes -1 when there is no road. JobOutput tests it to choose the view after
        ' output.
        TotalCnt = UBound(stRoadType)
    End Sub

    Private Sub JobsEnable()
        Dim SiteRead As Boolean = iLineP IsNot Nothing
        For Each b As Button In {ButtonRinchi, ButtonDouro, ButtonSumikiri, ButtonSokutei, ButtonEnsyou,
                                 ButtonSetback, ButtonKinrin, ButtonExcelOut, ButtonExcelNew}
            b.Enabled = SiteRead
        Next
        ' The spinner shows 1-based line numbers; BorderMark subtracts 1 to get the index.
        If SiteRead Then NumericUpDownLine.Maximum = iLineP.Length
    End Sub

    ''' <summary>
    ''' Draws the loaded lines and the site coloured by kind; OpnFlg 0 chooses the roads view (3
    ''' while two road points are picked, else 5).
    ''' </summary>
    Private Sub ViewDraw(Optional OpnFlg As Integer = 0)
        If iLineP IsNot Nothing Then
            ' Only the default view resets the working arrays, which throws away the last job's
            ' results. Passing 3, 4 or 5 draws those results instead.
            If OpnFlg = 0 Then Restore()
            MyPictureBoxDraw.Tfrm = UBound(iLineP)
            MyPictureBoxDraw.boundary()
            For j As Integer = 0 To UBound(iLineP)
                ' Colours and labels come from the pristine kinds, so a BorderMark change shows at
                ' once.
                MyPictureBoxDraw.WarikomiClr(iBorderP(j), j)
                MyPictureBoxDraw.WarikomiStr(iBorderP(j), j)
            Next
        End If
        If OpnFlg = 0 Then OpnFlg = If(PickCnt = 2, 3, 5)
        MyPictureBoxDraw.LineWrite(OpnFlg)
    End Sub

#Region "View"
    Private Sub PictureBox1_MouseWheel(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseWheel, MyBase.MouseWheel
        ' The two factors multiply to 1 (0.8 × 1.25), so one notch each way returns to the same
        ' scale.
        MyPictureBoxDraw.SizeChng(If(e.Delta > 0, 0.8!, 1.25!))
        ViewDraw()
    End Sub

    Private Sub PictureBox1_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox1.MouseEnter
        ' A picture box takes no focus; with none on the panel the wheel reaches the window.
        ActiveControl = Nothing
    End Sub

    Private Sub PictureBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseDown
        If e.Button = MouseButtons.Right Then
            DragPnt = e.Location
        ElseIf e.Button = MouseButtons.Left Then
            ' A third click drops the old pair. The ReDim below then clears stRoadPnt before the
            ' first point of the new pair is stored.
            If PickCnt = 2 Then PickCnt = 0
            Dim x, y As Double
            ' Henkan fills x and y from the pixel position; the stored road points are those
            ' values, not pixels.
            MyPictureBoxDraw.Henkan(e.X, e.Y, x, y)
            If PickCnt = 0 Then
                ReDim stRoadPnt(1)
                MyPictureBoxDraw.PointMake(e.X, e.Y, 0)
            Else
                MyPictureBoxDraw.PointMake2(e.X, e.Y, 1)
            End If
            stRoadPnt(PickCnt).ptX = x
            stRoadPnt(PickCnt).ptY = y
            PickCnt += 1
            ViewDraw()
        End If
    End Sub

    Private Sub PictureBox1_MouseMove(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseMove
        If e.Button <> MouseButtons.Right Then Return
        Dim Scl As Integer
        MyPictureBoxDraw.FlgScl(Scl)
        ' The pixel change is multiplied by Scl. For example, a 10-pixel move with Scl = 5 passes
        ' 50 to ViewMoveX.
        MyPictureBoxDraw.ViewMoveX((e.X - DragPnt.X) * Scl)
        MyPictureBoxDraw.ViewMoveY((e.Y - DragPnt.Y) * Scl)
        DragPnt = e.Location
        ViewDraw()
    End Sub

    Private Sub PictureBox1_Resize(sender As Object, e As EventArgs) Handles PictureBox1.Resize
        ' Skips the call until the picture box has been attached in Load, and while the box has no
        ' area.
        If MyPictureBoxDraw.MyPictureBox Is Nothing OrElse PictureBox1.Width < 1 OrElse PictureBox1.Height < 1 Then Return
        MyPictureBoxDraw.PositionMake()
        ViewDraw()
    End Sub
#End Region

#Region "Marking the site"
    Private Sub ButtonRinchi_Click(sender As Object, e As EventArgs) Handles ButtonRinchi.Click
        BorderMark(1)
    End Sub

    Private Sub ButtonDouro_Click(sender As Object, e As EventArgs) Handles ButtonDouro.Click
        If PickCnt < 2 Then
            MessageBox.Show("反対側道路の2点を指示してください。", "確認")
            Return
        End If
        ' A road needs both picked points, because BorderMark reads stRoadPnt(0) and stRoadPnt(1).
        BorderMark(2)
    End Sub

    Private Sub ButtonSumikiri_Click(sender As Object, e As EventArgs) Handles ButtonSumikiri.Click
        BorderMark(3)
    End Sub

    ''' <summary>
    ''' Sets the kind of the chosen boundary line; a road takes the two picked points as its far
    ''' side, turned to run the same way as the boundary line.
    ''' </summary>
    Private Sub BorderMark(Kind As Integer)
        Dim k As Integer = CInt(NumericUpDownLine.Value) - 1
        ' The pristine copies are the ones written, because ViewDraw's Restore would overwrite any
        ' change made to the working arrays.
        iBorderP(k) = Kind
        ' Drops any earlier road on line k, so marking a line again replaces its road rather than
        ' adding a second one. Marking it 1 or 3 removes the road.
        stRoadTypeP = stRoadTypeP.Where(Function(r) r.iBrdNum <> k).ToArray()
        If Kind = 2 Then
            Dim Road As RoadType
            Road.StPoint = stRoadPnt(0)
            Road.EnPoint = stRoadPnt(1)
            With iLineP(k)
                ' A negative dot product means the road runs against the boundary line. For
                ' example, line (0,0)-(10,0) with picks (10,5),(0,5) gives 10 × -10 = -100, so the
                ' picks are swapped to run (0,5)-(10,5).
                If (.enPoint.ptX - .stPoint.ptX) * (Road.EnPoint.ptX - Road.StPoint.ptX) +
                   (.enPoint.ptY - .stPoint.ptY) * (Road.EnPoint.ptY - Road.StPoint.ptY) < 0 Then
                    Road.StPoint = stRoadPnt(1)
                    Road.EnPoint = stRoadPnt(0)
                End If
            End With
            Road.iBrdNum = k
            Road.iBrdLapNum = -1
            ' Roads are kept sorted by boundary index, so their order follows the line order.
            stRoadTypeP = stRoadTypeP.Append(Road).OrderBy(Function(r) r.iBrdNum).ToArray()
        End If
        ViewDraw()
    End Sub
#End Region

#Region "Jobs"
    Private Sub OutputOptions()
        With MyTextWork
            .bMinashiLine = CheckBoxMinashiLine.Checked
            .bMinashiName = CheckBoxMinashiName.Checked
            .bRoadWideWrite = CheckBoxRoadWide.Checked
            .bRoadCntrWrite = CheckBoxRoadCntr.Checked
            .bRikauDstncWrite = CheckBoxRikauDstnc.Checked
            .bRikauLineWrite = CheckBoxRikauLine.Checked
            .bKyoukaiName = CheckBoxKyoukai.Checked
            .bSiteSumWrite = CheckBoxSiteSum.Checked
            .bSitePntWrite = CheckBoxSitePnt.Checked
        End With
        ' Val reads leading digits and gives 0 for text that does not start with a number, for
        ' example "abc" gives 0 and "2.5mm" gives 2.5.
        sTextH = Val(TextBoxTextH.Text)
        SitePntR = Val(TextBoxSitePntR.Text)
    End Sub

    ''' <summary>
    ''' Jw_cad draws jwc_temp.txt once the program has ended, so that output closes the window.
    ''' </summary>
    Private Sub JobOutput(Out2 As Boolean)
        If RadioButtonAcad.Checked Then
            ' AutoCAD output sets the text metrics for itself; a later Jw_cad output needs those read.
            Dim JwScale = iScale, JwW = siTxtTypeW, JwH = siTxtTypeH
            If Out2 Then
                MyTextWork.AcadOut2()
                ViewDraw()
            Else
                MyTextWork.AcadOut()
                ' View 4 keeps the job's road results on screen; with no road, 0 restores and
                ' redraws the plain site.
                ViewDraw(If(TotalCnt > -1, 4, 0))
            End If
            iScale = JwScale : siTxtTypeW = JwW : siTxtTypeH = JwH
        Else
            If Out2 Then MyTextWork.TextOut2() Else MyTextWork.TextOut(0)
            Close()
        End If
    End Sub

    Private Sub ButtonSokutei_Click(sender As Object, e As EventArgs) Handles ButtonSokutei.Click
        ' Every job starts with Restore, so earlier jobs cannot change its input.
        Restore()
        OutputOptions()
        MyModelWork.HeisaFlg = If(CheckBoxHeisa.Checked, 1, 0)
        MyTextWork.HeisaFlg = MyModelWork.HeisaFlg
        MyModelWork.RoadWide()
        MyModelWork.MinashiSenSyousai(0)
        MyModelWork.MinashisenKetsugou()
        MyModelWork.Sokuteisen()
        If MyModelWork.HeisaFlg = 0 Then
            MyModelWork.SokuteisenDelete()
            MyModelWork.HassanLine()
            ' stHassan* are only filled after HassanLine, so the copy belongs inside this branch.
            HassanCopy()
        End If
        MyTextWork.EnshowFlg = 0
        JobOutput(False)
    End Sub

    ''' <summary>
    ''' TextOut and AcadOut read stNewHassan*, which only TextWork's Boundary and Add members fill.
    ''' </summary>
    Private Sub HassanCopy()
        With MyTextWork
            ' The MM, M5 and M10 arrays are all indexed by i up to stHassanMM's upper bound.
            .THassan = UBound(stHassanMM)
            .HassanBoundary()
            For i As Integer = 0 To .THassan
                For Each Pair In {(stHassanMM, CType(AddressOf .AddHassanMM, HassanAdd)),
                                  (stHassanM5, CType(AddressOf .AddHassanM5, HassanAdd)),
                                  (stHassanM10, CType(AddressOf .AddHassanM10, HassanAdd))}
                    Dim L() As Line = Pair.Item1(i).stLine
                    ' A record with one line passes the default Line as its second line.
                    Dim L1 As Line = If(UBound(L) > 0, L(1), Nothing)
                    Pair.Item2(L(0).stPoint.ptX, L(0).stPoint.ptY, L(0).enPoint.ptX, L(0).enPoint.ptY,
                               L1.stPoint.ptX, L1.stPoint.ptY, L1.enPoint.ptX, L1.enPoint.ptY, i)
                Next
            Next
            .THassanLR = UBound(stHassanLM)
            ' Caps each curve at 25 lines: j runs up to Min(upper bound, 24), so an upper bound of
            ' 30 gives j = 0 to 24.
            .THassanPtch = 24
            .HassanLRBoundary()
            For i As Integer = 0 To .THassanLR
                For Each Pair In {(stHassanLM(i).stCarv, CType(AddressOf .AddHassanLM, CarvAdd)),
                                  (stHassanRM(i).stCarv, CType(AddressOf .AddHassanRM, CarvAdd)),
                                  (stHassanL5(i).stCarv, CType(AddressOf .AddHassanL5, CarvAdd)),
                                  (stHassanR5(i).stCarv, CType(AddressOf .AddHassanR5, CarvAdd)),
                                  (stHassanL10(i).stCarv, CType(AddressOf .AddHassanL10, CarvAdd)),
                                  (stHassanR10(i).stCarv, CType(AddressOf .AddHassanR10, CarvAdd))}
                    If Pair.Item1 Is Nothing Then Continue For
                    For j As Integer = 0 To Math.Min(UBound(Pair.Item1), .THassanPtch)
                        With Pair.Item1(j)
                            Pair.Item2(.stPoint.ptX, .stPoint.ptY, .enPoint.ptX, .enPoint.ptY, i, j)
                        End With
                    Next
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' These signatures match the Add members, so AddressOf can be converted and one loop body
    ''' serves every source array.
    ''' </summary>
    Private Delegate Sub HassanAdd(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double,
                                   X3 As Double, Y3 As Double, X4 As Double, Y4 As Double, i As Integer)
    Private Delegate Sub CarvAdd(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, i As Integer, j As Integer)

    Private Sub ButtonEnsyou_Click(sender As Object, e As EventArgs) Handles ButtonEnsyou.Click
        Restore()
        OutputOptions()
        ' This job always uses HeisaFlg 1 and passes 1 to MinashiSenSyousai, whatever
        ' CheckBoxHeisa shows.
        MyModelWork.HeisaFlg = 1
        MyTextWork.HeisaFlg = 1
        MyModelWork.RoadWide()
        MyModelWork.MinashiSenSyousai(1)
        MyModelWork.MinashisenKetsugouE()
        MyModelWork.Ensyousen()
        MyTextWork.EnshowFlg = 1
        JobOutput(False)
    End Sub

    ''' <summary>
    ''' The road drawings and site labels of TextOut2 and AcadOut2: road data from RoadWide and
    ''' MinashiSenSyousai, then the pristine site with each line's kind in dLoadWide beside it.
    ''' </summary>
    Private Sub SiteLabelsPrepare()
        Restore()
        OutputOptions()
        MyModelWork.HeisaFlg = If(CheckBoxHeisa.Checked, 1, 0)
        MyModelWork.RoadWide()
        MyModelWork.MinashiSenSyousai(0)
        ' The second Restore undoes RoadWide's rewriting of iLine and stRoadType. Any other
        ' results it produced are left in place.
        Restore()
        dLoadWide = iBorder.Select(Function(b) CDbl(b)).ToArray()
    End Sub

    Private Sub ButtonSetback_Click(sender As Object, e As EventArgs) Handles ButtonSetback.Click
        SiteLabelsPrepare()
        ' A percentage: "30" gives 0.3 and mode 2; an empty box or 0 gives mode 1.
        SetBckRate = Val(TextBoxSetBckRate.Text) / 100
        SetBckMode = If(SetBckRate > 0, 2, 1)
        bSetBckRpt = CheckBoxSetBckRpt.Checked
        MyTextWork.SetbackFlg = 1
        If bSetBckRpt Then
            StbckRptDst = Val(TextBoxStbckRptDst.Text)
            ' The absolute value removes the orientation sign, and dividing by 1,000,000 turns mm²
            ' into m².
            AreaSum = Math.Abs(ChckWork.AreaCal(iLine)) / 1000000
        Else
            SetBckDst = Val(TextBoxSetBckDst.Text)
            ModelWork2.OffsetMake()
            ' OffsetMake rewrites iLine, so the line set is taken from the pristine copy again
            ' before output.
            iLine = iLineP.Clone()
        End If
        JobOutput(True)
    End Sub

    Private Sub ButtonKinrin_Click(sender As Object, e As EventArgs) Handles ButtonKinrin.Click
        SiteLabelsPrepare()
        KinrinDst = Val(TextBoxKinrinDst.Text)
        MyModelWork.KinrinAreaMake()
        MyTextWork.SetbackFlg = 0
        MyTextWork.KinrinFlg = 1
        ClrFlg = If(CheckBoxClr.Checked, 1, 0)
        If ClrFlg = 1 Then
            ClrStr = TextBoxClrStr.Text
            ' Every point of stVolPnt except the last one.
            stPolylineIn = stVolPnt.Take(stVolPnt.Length - 1).ToArray()
            ' Collects Kinrin end points, drops exact (0, 0) values and exact duplicates.
            stPolylineOt = Kinrin.SelectMany(Function(l) {l.stPoint, l.enPoint}).Where(Function(p) p.ptX <> 0 Or p.ptY <> 0).Distinct().ToArray()
            ModelWork2.SolidMake()
            ' The total is emptied first. A range with fewer than 3 points is skipped rather than
            ' triangulated.
            stTriAngleSum = {}
            For Each Range() As Point In {stRange1, stRange2}
                If Range IsNot Nothing AndAlso Range.Length >= 3 Then
                    ModelWork2.SansyaMain(Range)
                    stTriAngleSum = stTriAngleSum.Concat(stTriAngle).ToArray()
                End If
            Next
        End If
        JobOutput(True)
    End Sub
#End Region

#Region "Excel"
    ' Each Excel routine releases its objects after its work is done; on this machine
    ' ReleaseComObject refuses the Excel stand-in's objects, which are no COM objects, so that one
    ' exception is let go.
    Private Sub ButtonExcelOut_Click(sender As Object, e As EventArgs) Handles ButtonExcelOut.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then ExcelOut(OpenFileDialog1.FileName)
    End Sub

    Friend Sub ExcelOut(FilePath As String)
        Restore()
        MyExcelWork.sPath = FilePath
        Try
            ' The filter catches only an ArgumentException raised from ReleaseComObject; any other
            ' exception propagates to the caller.
            MyExcelWork.NewExcelOpen()
        Catch ex As ArgumentException When ex.TargetSite.Name = "ReleaseComObject"
        End Try
    End Sub

    Private Sub ButtonExcelNew_Click(sender As Object, e As EventArgs) Handles ButtonExcelNew.Click
        Restore()
        Try
            MyExcelWork.NewExcelNew()
        Catch ex As ArgumentException When ex.TargetSite.Name = "ReleaseComObject"
        End Try
    End Sub

    Private Sub ButtonExcelRead_Click(sender As Object, e As EventArgs) Handles ButtonExcelRead.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then ExcelRead(OpenFileDialog1.FileName)
    End Sub

    Friend Sub ExcelRead(FilePath As String)
        MyExcelWork.sPath = FilePath
        ' Reset so that only a read that sets KeyRead to 1 replaces the pristine copies.
        KeyRead = 0
        Try
            MyExcelWork.NewExcelRead()
        Catch ex As ArgumentException When ex.TargetSite.Name = "ReleaseComObject"
        Finally
            ' Finally runs even when another exception propagates. A failed read then keeps the
            ' previous pristine site and still updates the buttons and the view.
            If KeyRead = 1 Then KeepPristine()
            If iLineP IsNot Nothing Then Restore()
            JobsEnable()
            ViewDraw()
        End Try
    End Sub
#End Region

End Class
