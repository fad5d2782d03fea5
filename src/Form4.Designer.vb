<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form4
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.LabelLine = New System.Windows.Forms.Label()
        Me.NumericUpDownLine = New System.Windows.Forms.NumericUpDown()
        Me.ButtonRinchi = New System.Windows.Forms.Button()
        Me.ButtonDouro = New System.Windows.Forms.Button()
        Me.ButtonSumikiri = New System.Windows.Forms.Button()
        Me.CheckBoxHeisa = New System.Windows.Forms.CheckBox()
        Me.CheckBoxMinashiLine = New System.Windows.Forms.CheckBox()
        Me.CheckBoxMinashiName = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRoadWide = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRoadCntr = New System.Windows.Forms.CheckBox()
        Me.CheckBoxRikauDstnc = New System.Windows.Forms.CheckBox()
        Me.RadioButtonJw = New System.Windows.Forms.RadioButton()
        Me.RadioButtonAcad = New System.Windows.Forms.RadioButton()
        Me.LabelTextH = New System.Windows.Forms.Label()
        Me.TextBoxTextH = New System.Windows.Forms.TextBox()
        Me.ButtonSokutei = New System.Windows.Forms.Button()
        Me.ButtonEnsyou = New System.Windows.Forms.Button()
        Me.LabelSetBckDst = New System.Windows.Forms.Label()
        Me.TextBoxSetBckDst = New System.Windows.Forms.TextBox()
        Me.CheckBoxSetBckRpt = New System.Windows.Forms.CheckBox()
        Me.TextBoxStbckRptDst = New System.Windows.Forms.TextBox()
        Me.LabelSetBckRate = New System.Windows.Forms.Label()
        Me.TextBoxSetBckRate = New System.Windows.Forms.TextBox()
        Me.CheckBoxRikauLine = New System.Windows.Forms.CheckBox()
        Me.ButtonSetback = New System.Windows.Forms.Button()
        Me.LabelKinrinDst = New System.Windows.Forms.Label()
        Me.TextBoxKinrinDst = New System.Windows.Forms.TextBox()
        Me.CheckBoxClr = New System.Windows.Forms.CheckBox()
        Me.TextBoxClrStr = New System.Windows.Forms.TextBox()
        Me.CheckBoxKyoukai = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSiteSum = New System.Windows.Forms.CheckBox()
        Me.CheckBoxSitePnt = New System.Windows.Forms.CheckBox()
        Me.TextBoxSitePntR = New System.Windows.Forms.TextBox()
        Me.ButtonKinrin = New System.Windows.Forms.Button()
        Me.ButtonExcelOut = New System.Windows.Forms.Button()
        Me.ButtonExcelNew = New System.Windows.Forms.Button()
        Me.ButtonExcelRead = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownLine, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoScroll = True
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.WrapContents = False
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(200, 700)
        Me.FlowLayoutPanel1.Controls.Add(Me.LabelLine)
        Me.FlowLayoutPanel1.Controls.Add(Me.NumericUpDownLine)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonRinchi)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonDouro)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonSumikiri)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxHeisa)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxMinashiLine)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxMinashiName)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxRoadWide)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxRoadCntr)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxRikauDstnc)
        Me.FlowLayoutPanel1.Controls.Add(Me.RadioButtonJw)
        Me.FlowLayoutPanel1.Controls.Add(Me.RadioButtonAcad)
        Me.FlowLayoutPanel1.Controls.Add(Me.LabelTextH)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxTextH)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonSokutei)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonEnsyou)
        Me.FlowLayoutPanel1.Controls.Add(Me.LabelSetBckDst)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxSetBckDst)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxSetBckRpt)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxStbckRptDst)
        Me.FlowLayoutPanel1.Controls.Add(Me.LabelSetBckRate)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxSetBckRate)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxRikauLine)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonSetback)
        Me.FlowLayoutPanel1.Controls.Add(Me.LabelKinrinDst)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxKinrinDst)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxClr)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxClrStr)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxKyoukai)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxSiteSum)
        Me.FlowLayoutPanel1.Controls.Add(Me.CheckBoxSitePnt)
        Me.FlowLayoutPanel1.Controls.Add(Me.TextBoxSitePntR)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonKinrin)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonExcelOut)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonExcelNew)
        Me.FlowLayoutPanel1.Controls.Add(Me.ButtonExcelRead)
        '
        'LabelLine
        '
        Me.LabelLine.Name = "LabelLine"
        Me.LabelLine.AutoSize = True
        Me.LabelLine.Text = "境界No."
        '
        'NumericUpDownLine
        '
        Me.NumericUpDownLine.Name = "NumericUpDownLine"
        Me.NumericUpDownLine.Size = New System.Drawing.Size(170, 23)
        Me.NumericUpDownLine.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'ButtonRinchi
        '
        Me.ButtonRinchi.Name = "ButtonRinchi"
        Me.ButtonRinchi.Size = New System.Drawing.Size(170, 23)
        Me.ButtonRinchi.Text = "隣地"
        '
        'ButtonDouro
        '
        Me.ButtonDouro.Name = "ButtonDouro"
        Me.ButtonDouro.Size = New System.Drawing.Size(170, 23)
        Me.ButtonDouro.Text = "道路"
        '
        'ButtonSumikiri
        '
        Me.ButtonSumikiri.Name = "ButtonSumikiri"
        Me.ButtonSumikiri.Size = New System.Drawing.Size(170, 23)
        Me.ButtonSumikiri.Text = "隅切"
        '
        'CheckBoxHeisa
        '
        Me.CheckBoxHeisa.Name = "CheckBoxHeisa"
        Me.CheckBoxHeisa.AutoSize = True
        Me.CheckBoxHeisa.Text = "閉鎖"
        Me.CheckBoxHeisa.Checked = True
        '
        'CheckBoxMinashiLine
        '
        Me.CheckBoxMinashiLine.Name = "CheckBoxMinashiLine"
        Me.CheckBoxMinashiLine.AutoSize = True
        Me.CheckBoxMinashiLine.Text = "みなし境界線"
        '
        'CheckBoxMinashiName
        '
        Me.CheckBoxMinashiName.Name = "CheckBoxMinashiName"
        Me.CheckBoxMinashiName.AutoSize = True
        Me.CheckBoxMinashiName.Text = "みなし境界線名"
        '
        'CheckBoxRoadWide
        '
        Me.CheckBoxRoadWide.Name = "CheckBoxRoadWide"
        Me.CheckBoxRoadWide.AutoSize = True
        Me.CheckBoxRoadWide.Text = "道路幅員"
        '
        'CheckBoxRoadCntr
        '
        Me.CheckBoxRoadCntr.Name = "CheckBoxRoadCntr"
        Me.CheckBoxRoadCntr.AutoSize = True
        Me.CheckBoxRoadCntr.Text = "道路中心線"
        '
        'CheckBoxRikauDstnc
        '
        Me.CheckBoxRikauDstnc.Name = "CheckBoxRikauDstnc"
        Me.CheckBoxRikauDstnc.AutoSize = True
        Me.CheckBoxRikauDstnc.Text = "離隔距離"
        '
        'RadioButtonJw
        '
        Me.RadioButtonJw.Name = "RadioButtonJw"
        Me.RadioButtonJw.AutoSize = True
        Me.RadioButtonJw.Text = "Jw_cad"
        Me.RadioButtonJw.Checked = True
        '
        'RadioButtonAcad
        '
        Me.RadioButtonAcad.Name = "RadioButtonAcad"
        Me.RadioButtonAcad.AutoSize = True
        Me.RadioButtonAcad.Text = "AutoCAD"
        '
        'LabelTextH
        '
        Me.LabelTextH.Name = "LabelTextH"
        Me.LabelTextH.AutoSize = True
        Me.LabelTextH.Text = "文字高さ (mm)"
        '
        'TextBoxTextH
        '
        Me.TextBoxTextH.Name = "TextBoxTextH"
        Me.TextBoxTextH.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxTextH.Text = "250"
        '
        'ButtonSokutei
        '
        Me.ButtonSokutei.Name = "ButtonSokutei"
        Me.ButtonSokutei.Size = New System.Drawing.Size(170, 23)
        Me.ButtonSokutei.Text = "測定線"
        '
        'ButtonEnsyou
        '
        Me.ButtonEnsyou.Name = "ButtonEnsyou"
        Me.ButtonEnsyou.Size = New System.Drawing.Size(170, 23)
        Me.ButtonEnsyou.Text = "延焼線"
        '
        'LabelSetBckDst
        '
        Me.LabelSetBckDst.Name = "LabelSetBckDst"
        Me.LabelSetBckDst.AutoSize = True
        Me.LabelSetBckDst.Text = "後退距離 (mm)"
        '
        'TextBoxSetBckDst
        '
        Me.TextBoxSetBckDst.Name = "TextBoxSetBckDst"
        Me.TextBoxSetBckDst.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxSetBckDst.Text = "1000"
        '
        'CheckBoxSetBckRpt
        '
        Me.CheckBoxSetBckRpt.Name = "CheckBoxSetBckRpt"
        Me.CheckBoxSetBckRpt.AutoSize = True
        Me.CheckBoxSetBckRpt.Text = "繰返し"
        '
        'TextBoxStbckRptDst
        '
        Me.TextBoxStbckRptDst.Name = "TextBoxStbckRptDst"
        Me.TextBoxStbckRptDst.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxStbckRptDst.Text = "1000"
        '
        'LabelSetBckRate
        '
        Me.LabelSetBckRate.Name = "LabelSetBckRate"
        Me.LabelSetBckRate.AutoSize = True
        Me.LabelSetBckRate.Text = "後退率 %"
        '
        'TextBoxSetBckRate
        '
        Me.TextBoxSetBckRate.Name = "TextBoxSetBckRate"
        Me.TextBoxSetBckRate.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxSetBckRate.Text = ""
        '
        'CheckBoxRikauLine
        '
        Me.CheckBoxRikauLine.Name = "CheckBoxRikauLine"
        Me.CheckBoxRikauLine.AutoSize = True
        Me.CheckBoxRikauLine.Text = "後退線名"
        '
        'ButtonSetback
        '
        Me.ButtonSetback.Name = "ButtonSetback"
        Me.ButtonSetback.Size = New System.Drawing.Size(170, 23)
        Me.ButtonSetback.Text = "壁面後退"
        '
        'LabelKinrinDst
        '
        Me.LabelKinrinDst.Name = "LabelKinrinDst"
        Me.LabelKinrinDst.AutoSize = True
        Me.LabelKinrinDst.Text = "近隣距離 (mm)"
        '
        'TextBoxKinrinDst
        '
        Me.TextBoxKinrinDst.Name = "TextBoxKinrinDst"
        Me.TextBoxKinrinDst.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxKinrinDst.Text = "5000"
        '
        'CheckBoxClr
        '
        Me.CheckBoxClr.Name = "CheckBoxClr"
        Me.CheckBoxClr.AutoSize = True
        Me.CheckBoxClr.Text = "塗り"
        '
        'TextBoxClrStr
        '
        Me.TextBoxClrStr.Name = "TextBoxClrStr"
        Me.TextBoxClrStr.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxClrStr.Text = ""
        '
        'CheckBoxKyoukai
        '
        Me.CheckBoxKyoukai.Name = "CheckBoxKyoukai"
        Me.CheckBoxKyoukai.AutoSize = True
        Me.CheckBoxKyoukai.Text = "境界線名"
        '
        'CheckBoxSiteSum
        '
        Me.CheckBoxSiteSum.Name = "CheckBoxSiteSum"
        Me.CheckBoxSiteSum.AutoSize = True
        Me.CheckBoxSiteSum.Text = "敷地面積"
        '
        'CheckBoxSitePnt
        '
        Me.CheckBoxSitePnt.Name = "CheckBoxSitePnt"
        Me.CheckBoxSitePnt.AutoSize = True
        Me.CheckBoxSitePnt.Text = "敷地点"
        '
        'TextBoxSitePntR
        '
        Me.TextBoxSitePntR.Name = "TextBoxSitePntR"
        Me.TextBoxSitePntR.Size = New System.Drawing.Size(170, 23)
        Me.TextBoxSitePntR.Text = "300"
        '
        'ButtonKinrin
        '
        Me.ButtonKinrin.Name = "ButtonKinrin"
        Me.ButtonKinrin.Size = New System.Drawing.Size(170, 23)
        Me.ButtonKinrin.Text = "近隣範囲"
        '
        'ButtonExcelOut
        '
        Me.ButtonExcelOut.Name = "ButtonExcelOut"
        Me.ButtonExcelOut.Size = New System.Drawing.Size(170, 23)
        Me.ButtonExcelOut.Text = "Excel書出"
        '
        'ButtonExcelNew
        '
        Me.ButtonExcelNew.Name = "ButtonExcelNew"
        Me.ButtonExcelNew.Size = New System.Drawing.Size(170, 23)
        Me.ButtonExcelNew.Text = "Excel新規"
        '
        'ButtonExcelRead
        '
        Me.ButtonExcelRead.Name = "ButtonExcelRead"
        Me.ButtonExcelRead.Size = New System.Drawing.Size(170, 23)
        Me.ButtonExcelRead.Text = "Excel読込"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Excel (*.xlsx)|*.xlsx"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Excel (*.xlsx)|*.xlsx"
        '
        'Form4
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(960, 640)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Name = "Form4"
        Me.Text = "敷地境界"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownLine, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents LabelLine As System.Windows.Forms.Label
    Friend WithEvents NumericUpDownLine As System.Windows.Forms.NumericUpDown
    Friend WithEvents ButtonRinchi As System.Windows.Forms.Button
    Friend WithEvents ButtonDouro As System.Windows.Forms.Button
    Friend WithEvents ButtonSumikiri As System.Windows.Forms.Button
    Friend WithEvents CheckBoxHeisa As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMinashiLine As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMinashiName As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRoadWide As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRoadCntr As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRikauDstnc As System.Windows.Forms.CheckBox
    Friend WithEvents RadioButtonJw As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonAcad As System.Windows.Forms.RadioButton
    Friend WithEvents LabelTextH As System.Windows.Forms.Label
    Friend WithEvents TextBoxTextH As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSokutei As System.Windows.Forms.Button
    Friend WithEvents ButtonEnsyou As System.Windows.Forms.Button
    Friend WithEvents LabelSetBckDst As System.Windows.Forms.Label
    Friend WithEvents TextBoxSetBckDst As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxSetBckRpt As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxStbckRptDst As System.Windows.Forms.TextBox
    Friend WithEvents LabelSetBckRate As System.Windows.Forms.Label
    Friend WithEvents TextBoxSetBckRate As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxRikauLine As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSetback As System.Windows.Forms.Button
    Friend WithEvents LabelKinrinDst As System.Windows.Forms.Label
    Friend WithEvents TextBoxKinrinDst As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxClr As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxClrStr As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxKyoukai As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSiteSum As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSitePnt As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxSitePntR As System.Windows.Forms.TextBox
    Friend WithEvents ButtonKinrin As System.Windows.Forms.Button
    Friend WithEvents ButtonExcelOut As System.Windows.Forms.Button
    Friend WithEvents ButtonExcelNew As System.Windows.Forms.Button
    Friend WithEvents ButtonExcelRead As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
