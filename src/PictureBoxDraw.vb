''' <summary>
''' Screen position = world / SclI - Mv, with world Y negated first so north is up. Mouse points in
''' PntNm are kept in screen pixels and are re-mapped by SizeChng, ViewMoveX and ViewMoveY.
''' </summary>
Public Class PictureBoxDraw
    'PictureBoxに描かれる図形の制御クラス
    'PictureBox描画関連の処理はすべてこのクラスに記述

    Private _MyPictureBox As System.Windows.Forms.PictureBox 'PictureBox
    ''' <summary>
    ''' Horizontal offset in screen pixels, subtracted after a world X is divided by SclI.
    ''' PositionMake sets it so the data center lands at PBX, and ViewMoveX shifts it.
    ''' </summary>
    Private MvX As Single         '表示位置X座標
    ''' <summary>
    ''' Vertical offset, applied after world Y has been negated, so it is measured in the flipped
    ''' north-up frame.
    ''' </summary>
    Private MvY As Single         '表示位置Y座標
    ''' <summary>
    ''' World units per screen pixel, so a larger value shows more area. PositionMake snaps it to a
    ''' fixed step and SizeChng multiplies it by the zoom factor.
    ''' </summary>
    Private SclI As Single         '表示スケール
    ''' <summary>
    ''' Input points held in screen pixels. A slot at (0,0) is treated as empty by every loop below
    ''' that moves or draws them.
    ''' </summary>
    Private PntNm() As Point      '入力点数
    ''' <summary>
    ''' Counts consecutive overlapping road entries so that each extra ",No." label in LineWrite is
    ''' pushed further right.
    ''' </summary>
    Private NumCnt As Integer      '帳票データ表示時の路線番号一時記録
    ''' <summary>
    ''' Upper bound of stLine before boundary3 grows it. Warikomi3 places new segments just after
    ''' this index.
    ''' </summary>
    Private LineNum As Integer      '上手からの線分加算後のNoを一時記録
    ''' <summary>
    ''' Center of the data extent in north-up world coordinates. PositionMake sets it and SizeChng
    ''' reuses it to keep that center in the middle of the box.
    ''' </summary>
    Private AvX As Single
    Private AvY As Single
    ''' <summary>
    ''' Half the PictureBox width and height as captured in PositionMake. A later resize of the box
    ''' is not seen until PositionMake runs again.
    ''' </summary>
    Private PBX As Single
    Private PBY As Single
    ''' <summary>
    ''' Pen color codes per stVolPnt segment, indexed by the same segment number j that LineWrite
    ''' uses.
    ''' </summary>
    Public Clrflg() As Integer      '線分の色識別
    ''' <summary>
    ''' Border kind per stVolPnt segment, compared with BorderType values in LineWrite to choose the
    ''' label text.
    ''' </summary>
    Public Strflg() As Integer      '実線・点線識別
    Public sRoadNum() As String      '大型資料 路線番号格納用
    ''' <summary>
    ''' Besides sizing Clrflg and Strflg, a value above 0 makes LineWrite read those arrays for
    ''' colors and border names.
    ''' </summary>
    Private _Tfrm As Integer    '小区画保存データ数格納用
    Private _Tfrm2 As Integer   '道路境界区間データ数格納用
    Private _Tfrm3 As Integer   '小区画以降既存線分数格納用

    ''' <summary>
    ''' The counts start at zero through the properties, so boundary sizes Clrflg and Strflg to one
    ''' element until Tfrm is set.
    ''' </summary>
    Sub New()
        Tfrm = 0
        Tfrm2 = 0
        Tfrm3 = 0
    End Sub

#Region "プロパティの定義"
    '===================================================================================================
    '***** PictureBox *****
    '===================================================================================================
    Public Property MyPictureBox() As System.Windows.Forms.PictureBox
        Get
            Return _MyPictureBox
        End Get
        Set(ByVal Value As System.Windows.Forms.PictureBox)
            _MyPictureBox = Value
        End Set
    End Property
    '===================================================================================================
    '小区画入力フレーム プロパティ
    Public Property Tfrm() As Integer
        Get
            Return _Tfrm
        End Get
        Set(ByVal Value As Integer)
            _Tfrm = Value
        End Set
    End Property
    '===================================================================================================
    '道路境界区間入力フレーム プロパティ
    Public Property Tfrm2() As Integer
        Get
            Return _Tfrm2
        End Get
        Set(ByVal Value As Integer)
            _Tfrm2 = Value
        End Set
    End Property
    '===================================================================================================
    '入力完了後追加境界区間データ数
    Public Property Tfrm3() As Integer
        Get
            Return _Tfrm3
        End Get
        Set(ByVal Value As Integer)
            _Tfrm3 = Value
        End Set
    End Property
#End Region

    'Publicなメソッドの定義
    '***** PictureBoxクラス内部のみで処理されるPrivateなメソッドはない *****

    Public Sub boundary()   '小区画保存データ数格納用配列領域指定　新旧両配列
        ' ReDim without Preserve gives Tfrm + 1 cleared elements and drops earlier codes. It must
        ' run before WarikomiClr and WarikomiStr, and again whenever Tfrm changes.
        ReDim Clrflg(Tfrm)
        ReDim Strflg(Tfrm)
    End Sub

    Public Sub boundary2()   '道路境界区画データ数格納用配列領域指定　新配列
        ' Drops every segment held in stLine and leaves Tfrm2 + 1 zeroed entries for Warikomi to
        ' fill at indexes 0 to Tfrm2.
        ReDim stLine(Tfrm2)
    End Sub

    Public Sub boundary3()   '道路境界区画データ数格納用配列のみ引継後データ数加算　新配列
        ' Existing segments are kept and Tfrm3 + 1 slots are added after them. Example: UBound 9
        ' with Tfrm3 = 2 gives UBound 12, so Warikomi3 with i = 0, 1 and 2 writes slots 10, 11 and
        ' 12.
        LineNum = UBound(stLine)
        ReDim Preserve stLine(LineNum + Tfrm3 + 1)
    End Sub

    ''' <summary>
    ''' Writes one segment's start and end into stLine(i). The index i must lie within the range set
    ''' by boundary2 or boundary3.
    ''' </summary>
    Public Sub Warikomi(ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByVal i As Integer)
        '個数を格納した配列に数値を割り込む　新配列
        stLine(i).stPoint.ptX = X1
        stLine(i).stPoint.ptY = Y1
        stLine(i).enPoint.ptX = X2
        stLine(i).enPoint.ptY = Y2
    End Sub

    Public Sub Warikomi3(ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double, ByVal i As Integer)
        '個数を格納した配列に数値を割り込む　新配列　追加分　境界区間データ格納上の境界区間項目数NoがLineNumの場合　LineNum3=LineNum+i+1　
        stLine(LineNum + i + 1).stPoint.ptX = X1
        ' Uses the LineNum saved by the latest boundary3 call, so boundary3 has to run first for i
        ' to count from the first added slot.
        stLine(LineNum + i + 1).stPoint.ptY = Y1
        stLine(LineNum + i + 1).enPoint.ptX = X2
        stLine(LineNum + i + 1).enPoint.ptY = Y2
    End Sub

    Public Sub WarikomiClr(ByVal flg As Integer, ByVal i As Integer)    '小区画の線色識別データ代入（赤1、青2、緑3）　LineNumのみの旧配列
        ' Codes 1, 2 and 3 select red, blue and green in LineWrite. Any other value leaves that
        ' segment's pen red.
        Clrflg(i) = flg
    End Sub

    Public Sub WarikomiStr(ByVal flg As Integer, ByVal i As Integer)    '実線、点線識別（直接境界1、道路境界2、隅切3）　LineNumのみの旧配列
        Strflg(i) = flg
    End Sub
    Public Sub WarikomiStr2(ByVal str As String, ByVal i As Integer)
        sRoadNum(i) = str
    End Sub


    '===================================================================================================
    Public Function FlgScl(ByRef SclGet As Integer)     '外部の画面制御部等に現状スケール数を受け渡し

        ' Returns the scale as an Integer, so a fractional scale left by SizeChng is rounded on
        ' the way out.
        SclGet = SclI

    End Function
    '===================================================================================================
    Public Sub PointMake(ByVal X1 As Double, ByVal Y1 As Double, ByVal i As Integer)
        'ポイントを指定回数分、配列領域確保　座標記憶　クリア i、　i=pntNum（配列個数）データに一致し次データ　と　-1データ、i=0データのいずれかを想定
        If i = -1 Then             'The first pnt is
            '常に図面を戻すための仮保存座標は考慮せず
            ReDim PntNm(0)
        ElseIf i = 0 Then
            ' With i = -1 the list resets to a single empty (0,0) slot, which the draw and move
            ' loops skip. With i = 0 a fresh list starts with this point as its only entry.
            ReDim PntNm(0)         'There is only one point registered due to the dialog appears when second point predicted to be input.
            PntNm(0).ptX = X1
            PntNm(0).ptY = Y1
        Else                        'Expanded dimension of point array to (i+1).
            ' Growing keeps earlier points. The value of i is expected to be one past the current
            ' upper bound, and a smaller i cuts off later points.
            ReDim Preserve PntNm(i)
            PntNm(i).ptX = X1
            PntNm(i).ptY = Y1
        End If

    End Sub
    '===================================================================================================
    Public Sub PointMake2(ByVal X1 As Double, ByVal Y1 As Double, ByVal i As Integer)
        ''ポイントを指定回数分、配列領域確保　座標記憶　クリア i、　i=pntNum（配列個数）データに一致し次データ　と　-1データ、i=0データのいずれかを想定
        If i = -1 Then             'The first pnt is
            '常に図面を戻すための仮保存座標は考慮せず
            ReDim PntNm(1)
        ElseIf i = 0 Then
            ' Here i = -1 leaves two empty slots, and i = 0 stores the first point in slot 0.
            ReDim PntNm(0)         'There is only one point registered due to the dialog appears when second point predicted to be input.
            PntNm(0).ptX = X1
            PntNm(0).ptY = Y1

        Else                        'Expanded dimension of point array to (i+1).
            ' For any i above 0 the point goes into slot 1. Slot 0 keeps the first point and slot
            ' 1 is replaced on each call.
            ReDim Preserve PntNm(i)
            PntNm(1).ptX = X1
            PntNm(1).ptY = Y1
        End If

    End Sub
    '===================================================================================================
    '===================================================================================================
    Public Function SizeChng(ByVal Mag As Single)       'マウスホイール操作による拡大縮小
        Dim sclOld As Single        '拡大縮小率変更前画面スケール
        Dim i As Integer            '汎用カウンタ
        Dim newX As Single          '入力点の拡大後X座標
        Dim newY As Single          '入力点の拡大後Y座標

        Dim MvXW As Single         '表示位置X座標
        Dim MvYW As Single         '表示位置Y座標

        ' The old scale and offsets are saved because each input point is first turned back into
        ' world units with them, and only then is the new mapping applied.
        sclOld = SclI
        MvXW = MvX                 '表示位置X座標
        MvYW = MvY                 '表示位置Y座標
        SclI = sclOld * Mag         'グローバル変数に応じて都度版に変更してください
        ' The offsets are rebuilt from the data center rather than adjusted, so the data center
        ' stays at the box center after a zoom. Any shift made by ViewMoveX or ViewMoveY is
        ' replaced. Example: SclI 150 with Mag 2 becomes 300, and MvX = AvX / 300 - PBX.
        MvX = AvX / SclI - PBX   '表示位置X座標
        MvY = AvY / SclI - PBY  '表示位置Y座標
        If PntNm Is Nothing = False Then      '入力点をスケール変換

            For i = 0 To UBound(PntNm)

                ' Empty (0,0) slots are not rescaled and so stay at the top-left corner.
                If PntNm(i).ptX = 0 And PntNm(i).ptY = 0 Then
                Else
                    ' Example: with sclOld 150, MvXW 10 and a point at x 40, the world value is
                    ' 7500. With SclI 300 and a new MvX of 5, the point moves to 7500 / 300 - 5 =
                    ' 20.
                    newX = ((PntNm(i).ptX + MvXW) * sclOld)
                    newY = ((PntNm(i).ptY + MvYW) * sclOld)
                    PntNm(i).ptX = (newX / SclI) - MvX
                    PntNm(i).ptY = (newY / SclI) - MvY
                End If

            Next
        End If
    End Function

    '===================================================================================================
    '表示位置のシンクロ
    '(マウスホイールで拡大/縮小する場合)
    '***** 内外の"Y"で時々問題発生の恐れ
    Public Function ViewMoveX(ByVal Dst As Single)
        Dim MvXW As Single         '表示位置X座標一時記録
        Dim i As Integer            '汎用カウンタ
        Dim newX As Single          '入力点の拡大後X座標

        MvXW = MvX                 '表示位置X座標
        ' Dst is in world units, so the view moves by Dst / SclI pixels. For example, Dst 300 at
        ' SclI 150 shifts lines and points 2 pixels toward positive screen X.
        MvX = MvXW - Dst / SclI '表示座標のX軸方向変換

        If PntNm Is Nothing = False Then      '入力点をスケール変換

            For i = 0 To UBound(PntNm)

                If PntNm(i).ptX = 0 And PntNm(i).ptY = 0 Then
                Else
                    ' Multiplying by SclI and dividing again leaves ptX + MvXW - MvX. Each
                    ' non-empty point therefore moves by the same Dst / SclI as the lines.
                    newX = ((PntNm(i).ptX + MvXW) * SclI)
                    PntNm(i).ptX = (newX / SclI) - MvX
                End If

            Next
        End If
    End Function
    Public Function ViewMoveY(ByVal Dst As Single)
        Dim MvYW As Single         '表示位置Y座標一時記録
        Dim i As Integer            '汎用カウンタ
        Dim newY As Single

        MvYW = MvY                 '表示位置Y座標
        ' Same shift along Y. Because world Y is negated before mapping, a positive Dst moves the
        ' drawing down the screen, toward smaller world Y.
        MvY = MvYW - Dst / SclI '表示座標のy軸方向変換
        If PntNm Is Nothing = False Then      '入力点をスケール変換

            For i = 0 To UBound(PntNm)

                If PntNm(i).ptX = 0 And PntNm(i).ptY = 0 Then
                Else
                    newY = ((PntNm(i).ptY + MvYW) * SclI)
                    ' As in ViewMoveX, this reduces to ptY + MvYW - MvY, which keeps input points
                    ' aligned with the shifted lines.
                    PntNm(i).ptY = (newY / SclI) - MvY
                End If

            Next
        End If
    End Function

    '===================================================================================================
    Public Sub PositionMake()

        Dim Sx As Double, Sy As Double, Ex As Double, Ey As Double      '線分の始点と終点
        Dim MaxX, MaxY, MinX, MinY As Single    '北西及び北東
        Dim MargineX As Single, MargineY As Single

        Dim i As Integer                '汎用カウンタ
        Dim LineNum2 As Integer         '入力線分数　ReDim Prereve時の領域確保用一時変数

        ' The half sizes are read from the box at this call. The fit, and the MvX and MvY that
        ' SizeChng and LineWrite rely on, match the box size at this moment.
        PBX = MyPictureBox.Width / 2   'PictureBox幅半分
        PBY = MyPictureBox.Height / 2  'PictureBox高半分
        ' The starting values sit far outside the expected coordinate range, so the first segment
        ' endpoint replaces them.
        MaxX = -1000000000      'MaxXに最小値を代入
        MinY = 1000000000
        MinX = 1000000000
        MaxY = -1000000000

        LineNum2 = UBound(stLine)
        For i = 0 To LineNum2
            'stLineの開始点or終了点のXYの合計最大値、最小値を求める
            Sx = stLine(i).stPoint.ptX
            ' Y is negated here, as in LineWrite, so the extent matches the north-up screen
            ' mapping.
            Sy = stLine(i).stPoint.ptY * -1
            Ex = stLine(i).enPoint.ptX
            Ey = stLine(i).enPoint.ptY * -1
            Dim vsx As Single = Sx
            Dim vsy As Single = Sy
            Dim vex As Single = Ex
            Dim vey As Single = Ey
            If MaxX < vsx Then
                MaxX = vsx
            End If
            If MaxX < vex Then
                MaxX = vex
            End If
            If MinX > vsx Then
                MinX = vsx
            End If
            If MinX > vex Then
                MinX = vex
            End If
            If MaxY < vsy Then
                MaxY = vsy
            End If
            If MaxY < vey Then
                MaxY = vey
            End If
            If MinY > vsy Then
                MinY = vsy
            End If
            If MinY > vey Then
                MinY = vey
            End If
        Next
        ' Center of the extent. The offsets computed at the end of this method place this point at
        ' (PBX, PBY).
        AvX = (MaxX + MinX) / 2      'X軸の中央位置
        AvY = (MaxY + MinY) / 2      'Y軸の中央位置
        ' Each margin is the number of world units per pixel needed to fit that axis in the whole
        ' box. The larger one decides so that both axes fit, and the factor 1.2 leaves roughly 8
        ' percent of the box free on each side.
        MargineX = (MaxX - MinX) / (PBX * 2)   'X方位の倍率
        MargineY = (MaxY - MinY) / (PBY * 2)   'Y方位の倍率
        If MargineX > MargineY Then  'SclIにMargineX とYの大きい方の値を代入
            SclI = MargineX
        Else
            SclI = MargineY
        End If
        SclI *= 1.2             'SclIを1.2倍する
        '1つ小さい単位にする
        If SclI < 30 Then
            ' Rounds up to the next step of the table, with 30 as the smallest step and 1000 for
            ' anything from 800 upward. Example: an extent 60000 wide in a 500-pixel box gives
            ' 120, times 1.2 is 144, which becomes 150. A single point or all-equal coordinates
            ' give 0 and so 30.
            SclI = 30
        ElseIf SclI < 40 Then
            SclI = 40
        ElseIf SclI < 50 Then
            SclI = 50
        ElseIf SclI < 75 Then
            SclI = 75
        ElseIf SclI < 100 Then
            SclI = 100
        ElseIf SclI < 150 Then
            SclI = 150
        ElseIf SclI < 200 Then
            SclI = 200
        ElseIf SclI < 300 Then
            SclI = 300
        ElseIf SclI < 400 Then
            SclI = 400
        ElseIf SclI < 500 Then
            SclI = 500
        ElseIf SclI < 600 Then
            SclI = 600
        ElseIf SclI < 700 Then
            SclI = 700
        ElseIf SclI < 800 Then
            SclI = 800
        Else
            SclI = 1000
        End If
        ' With these offsets, AvX / SclI - MvX equals PBX, so the data center is drawn at the box
        ' center.
        MvX = AvX / SclI - PBX   '表示位置X座標
        MvY = AvY / SclI - PBY  '表示位置Y座標

    End Sub

    Public Function Henkan(ByVal PntPX As Double, ByVal PntPY As Double,
                           ByRef PntNX As Double, ByRef PntNY As Double)
        'マウス座標をスケール座標に変換
        PntNX = ((PntPX + MvX) * SclI)
        ' Inverse of the drawing mapping: add the offset to the screen value, multiply by the
        ' scale, and negate Y back to world north-up. Example: SclI 150, MvX -50 and screen X 250
        ' give (250 - 50) * 150 = 30000.
        PntNY = ((PntPY + MvY) * SclI) * -1
    End Function
    Public Function HenkanR(ByVal PntPX As Double, ByVal PntPY As Double,
                            ByRef PntNX As Double, ByRef PntNY As Double)
        'スケール座標をマウス座標に変換
        PntNX = PntPX / SclI - MvX
        ' Same mapping that LineWrite applies to segments, turning a world point into screen
        ' pixels. Henkan undoes it.
        PntNY = (PntPY * -1) / SclI - MvY

    End Function
    '===================================================================================================
    Public Sub LineWrite(ByVal OpnFlg As Integer)
        'LineWrite()プロシージャ
        '点の移動処理、表示位置の平行移動をここでとり、座標をマウス座標からスケール座標に変換する
        Dim LineNum2 As Integer             '入力線分数　ReDim Prereve時の領域確保用一時変数
        Dim ReadLineNum As Integer          '陸測データで読込んだ線分数
        Dim WidthChar As Integer = 12       '文字の幅
        Dim rx As Double, ry As Double, rex As Double, rey As Double '線分始点、終点のX,Y座標
        Dim Sx As Single, Sy As Single, Ex As Single, Ey As Single  ''VBレグレーション調整後の座標数値
        ' Everything is drawn onto a fresh bitmap sized to the box, and the box shows it only when
        ' the drawing is finished.
        Dim Mcl As New Bitmap(MyPictureBox.Width, MyPictureBox.Height)
        Dim wG As Graphics

        wG = Graphics.FromImage(Mcl)

        'すでによみこまれた境界区画を表示する
        Dim i As Integer


        LineNum2 = UBound(stLine)
        ' Base layer: every stLine segment is drawn in black at 1 pixel. There is no empty-point
        ' check here, so (0,0) ends are drawn as well.
        For i = 0 To LineNum2
            rx = stLine(i).stPoint.ptX
            ry = stLine(i).stPoint.ptY * -1
            rex = stLine(i).enPoint.ptX
            rey = stLine(i).enPoint.ptY * -1
            Sx = rx
            Sy = ry
            Ex = rex
            Ey = rey
            Sx = (Sx / SclI - MvX)      '始点表示座標のX軸方向変換
            Sy = (Sy / SclI - MvY)      '始点表示座標のY軸方向変換
            Ex = (Ex / SclI - MvX)      '終点表示座標X軸の変換
            Ey = (Ey / SclI - MvY)      '終点表示座標Y軸の変換

            Dim p As New Pen(Color.Black, 1)        '線分の描画
            wG.DrawLine(p, Sx, Sy, Ex, Ey)
            p.Dispose()

        Next i
        Dim RdPnt As Single = 10        '点の表示用
        Dim fnt2 As New Font("ＭＳ Ｐゴシック", WidthChar)
        Dim Pointn As String
        Dim X2, Y2 As Single


        If PntNm Is Nothing = False Then     '入力点を描画
            ' Only the first slot is tested. If it is empty, no input points are drawn, even when
            ' later slots hold points.
            If PntNm(0).ptX = 0 And PntNm(0).ptY = 0 Then  '初期値が左上隅と一致すると注意が必要

            Else
                Dim PntPend As New Pen(Color.Red, 1)
                With PntPend
                    For i = 0 To UBound(PntNm)
                        X2 = PntNm(i).ptX
                        Y2 = PntNm(i).ptY

                        ' Number labels count from 1 and appear only when OpnFlg is below 3, while
                        ' the circles are drawn in every mode.
                        Pointn = "No." & (i + 1).ToString
                        wG.DrawEllipse(PntPend, X2 - RdPnt / 2, Y2 - RdPnt / 2, RdPnt, RdPnt)

                        'データ入力時のNo表記は6行目までと途中境界部で行い、上書き修正時6行目でも太文字で表す
                        If OpnFlg < 3 Then
                            wG.DrawString(Pointn, fnt2, Brushes.Red, X2 + 7.5, Y2 - 20)
                        End If

                    Next
                End With
                PntPend.Dispose()

            End If
        End If

        Dim j As Integer

        ' stVolPnt is treated as a chain of points: segment j joins point j to point j + 1, so N
        ' points give N - 1 segments.
        ReadLineNum = UBound(stVolPnt)
        For j = 0 To (ReadLineNum - 1)
            rx = stVolPnt(j).ptX     '始点の座標…ＸＹ反転
            ry = stVolPnt(j).ptY * -1

            rex = stVolPnt(j + 1).ptX    '終点の座標…ＸＹ反転
            rey = stVolPnt(j + 1).ptY * -1
            Dim p3 As New Pen(Color.Red, 2)
            ' And binds tighter than Or, so a segment is skipped when either of its ends is (0,0).
            If rx = 0 And ry = 0 Or rex = 0 And rey = 0 Then

            Else
                '点を拡大して最終的に座標を書き込む
                '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                Sx = rx    ' - MvX
                Sy = ry    '- MvY
                Ex = rex    '- MvX
                Ey = rey    '- MvY
                '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                Sx = (Sx / SclI - MvX)      '始点表示座標のX軸方向変換
                Sy = (Sy / SclI - MvY)    '始点表示座標のY軸方向変換
                Ex = (Ex / SclI - MvX)      '終点表示座標X軸の変換
                Ey = (Ey / SclI - MvY)    '終点表示座標Y軸の変換
                ' From OpnFlg 2 upward, segments get labels. With Tfrm above 0 they also get
                ' colors and border names from Clrflg and Strflg, which then must hold an entry
                ' for every segment index j.
                If OpnFlg >= 2 Then
                    If Tfrm > 0 Then
                        If Clrflg(j) = 1 Then
                            p3.Color = Color.Red    '境界の色表現 Red----
                        ElseIf Clrflg(j) = 2 Then
                            p3.Color = Color.Blue    '境界の色表現 Blue----
                        ElseIf Clrflg(j) = 3 Then
                            p3.Color = Color.Green    '境界の色表現 Green----
                        End If

                        '点線、実線、隅切の色表現
                        If Strflg(j) = BorderType.PROPER Then
                            Pointn = "No." & j + 1 & ":隣地境界線"
                        ElseIf Strflg(j) = BorderType.ROAD Then
                            Pointn = "No." & j + 1 & ":道路境界線"
                        ElseIf Strflg(j) = BorderType.TAPER Then
                            Pointn = "No." & j + 1 & ":隅切"
                        Else
                            Pointn = "No." & j + 1
                        End If

                        wG.DrawLine(p3, Sx, Sy, Ex, Ey)

                        ' Labels are placed at the segment midpoint in screen pixels.
                        wG.DrawString(Pointn, fnt2, Brushes.Black, (Sx + Ex) / 2, (Sy + Ey) / 2)
                    Else
                        Pointn = "No." & j + 1    '点線実線色表現解除後利用しなくてよい
                        wG.DrawLine(p3, Sx, Sy, Ex, Ey)

                        wG.DrawString(Pointn, fnt2, Brushes.Black, (Sx + Ex) / 2, (Sy + Ey) / 2)
                    End If
                Else
                    wG.DrawLine(p3, Sx, Sy, Ex, Ey)

                End If

            End If
            p3.Dispose()

        Next j


        If OpnFlg = 3 Then
            ' Only the segment from stRoadPnt(0) to stRoadPnt(1) is drawn, because j becomes 1
            ' after the first pass and that ends the loop.
            j = 0
            Do
                rx = stRoadPnt(j).ptX '始点の座標…ＸＹ反転
                ry = stRoadPnt(j).ptY * -1
                rex = stRoadPnt(j + 1).ptX '終点の座標…ＸＹ反転
                rey = stRoadPnt(j + 1).ptY * -1
                Dim p2 As New Pen(Color.Blue, 3)
                If rx = 0 And ry = 0 Or rex = 0 And rey = 0 Then

                Else
                    '点を拡大して最終的に座標を書き込む
                    '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                    Sx = rx
                    Sy = ry
                    Ex = rex
                    Ey = rey
                    '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                    Sx = (Sx / SclI - MvX)      '始点表示座標のX軸方向変換
                    Sy = (Sy / SclI - MvY)      '始点表示座標のY軸方向変換
                    Ex = (Ex / SclI - MvX)      '終点表示座標X軸の変換
                    Ey = (Ey / SclI - MvY)      '終点表示座標Y軸の変換
                    wG.DrawLine(p2, Sx, Sy, Ex, Ey)
                End If

                p2.Dispose()
                j += 1
            Loop Until j > 0

            ' With TotalCnt at -1 no road entries are drawn. Otherwise entries 0 to TotalCnt are
            ' drawn.
            If TotalCnt > -1 Then           '共有スペース上の道路中心線データのI座標インデックス最上限

                ' NumCnt resets on each call and after each entry without overlap, so the offset
                ' counts only the current run of overlapping entries.
                NumCnt = 0
                For j = 0 To TotalCnt
                    rx = stRoadType(j).StPoint.ptX '始点の座標…ＸＹ反転
                    ry = stRoadType(j).StPoint.ptY * -1
                    rex = stRoadType(j).EnPoint.ptX '終点の座標…ＸＹ反転
                    rey = stRoadType(j).EnPoint.ptY * -1
                    Dim p2 As New Pen(Color.Blue, 2)
                    '道路中心線を描画する時は2ピクセル幅で

                    '点を拡大して最終的に座標を書き込む
                    '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                    Sx = rx          '- MvX
                    Sy = ry          '- MvY
                    Ex = rex          '- MvX
                    Ey = rey          '- MvY
                    '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                    Sx = (Sx / SclI - MvX)       '始点表示座標のX軸方向変換
                    Sy = (Sy / SclI - MvY)  '始点表示座標のY軸方向変換
                    Ex = (Ex / SclI - MvX)       '終点表示座標X軸の変換
                    Ey = (Ey / SclI - MvY)  '終点表示座標Y軸の変換
                    wG.DrawLine(p2, Sx, Sy, Ex, Ey)

                    If stRoadType(j).iBrdLapNum > -1 Then     '幅員既入力の道路か否かを識別する
                        '途中区間に同じ道路があればの処理
                        NumCnt += 1
                        Pointn = ",No." & stRoadType(j).iBrdNum + 1
                        ' The shift grows with the run. For ",No.3" (5 characters) each step is (5
                        ' + 3) * 12 * 0.35 = 33.6 pixels, so the second overlapping entry is drawn
                        ' 67.2 pixels right of the midpoint.
                        wG.DrawString(Pointn, fnt2, Brushes.Blue, (Sx + Ex) / 2 + (NumCnt * (Pointn.Length + 3) * WidthChar * 0.35), (Sy + Ey) / 2)
                    Else
                        '区間途中に初出の道路の処理
                        Pointn = "No." & stRoadType(j).iBrdNum + 1
                        wG.DrawString(Pointn, fnt2, Brushes.Blue, (Sx + Ex) / 2, (Sy + Ey) / 2)
                        NumCnt = 0
                    End If

                    p2.Dispose()
                Next j
            End If
        End If

        If OpnFlg = 4 Then

            ' Width segments get circles at both ends and a label from dLoadWide at the same
            ' index, so dLoadWide needs an entry for every index of stRoadWideLine.
            ReadLineNum = UBound(stRoadWideLine)
            For j = 0 To ReadLineNum
                rx = stRoadWideLine(j).stPoint.ptX   '始点の座標…ＸＹ反転
                ry = stRoadWideLine(j).stPoint.ptY * -1
                rex = stRoadWideLine(j).enPoint.ptX   '終点の座標…ＸＹ反転
                rey = stRoadWideLine(j).enPoint.ptY * -1
                Dim p4 As New Pen(Color.Blue, 2)
                If rx = 0 And ry = 0 Or rex = 0 And rey = 0 Then

                Else
                    '点を拡大して最終的に座標を書き込む
                    '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                    Sx = rx          '- MvX
                    Sy = ry          '- MvY
                    Ex = rex          '- MvX
                    Ey = rey          '- MvY
                    '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                    Sx = (Sx / SclI - MvX)       '始点表示座標のX軸方向変換
                    Sy = (Sy / SclI - MvY)  '始点表示座標のY軸方向変換
                    Ex = (Ex / SclI - MvX)       '終点表示座標X軸の変換
                    Ey = (Ey / SclI - MvY)  '終点表示座標Y軸の変換
                    wG.DrawLine(p4, Sx, Sy, Ex, Ey)

                    RdPnt = 10
                    Pointn = "幅員" & dLoadWide(j).ToString
                    wG.DrawEllipse(p4, Sx - RdPnt / 2, Sy - RdPnt / 2, RdPnt, RdPnt)
                    wG.DrawEllipse(p4, Ex - RdPnt / 2, Ey - RdPnt / 2, RdPnt, RdPnt)

                    wG.DrawString(Pointn, fnt2, Brushes.Blue, (Sx + Ex) / 2, (Sy + Ey) / 2)

                End If

                p4.Dispose()
            Next j

            '道路幅員のライン描画
            For j = 0 To UBound(stRoadOppLine)
                ' The opposite-side lines use the same blue 2-pixel pen but get no label and no
                ' end circles.
                rx = stRoadOppLine(j).stPoint.ptX '始点の座標…ＸＹ反転
                ry = stRoadOppLine(j).stPoint.ptY * -1
                rex = stRoadOppLine(j).enPoint.ptX '終点の座標…ＸＹ反転
                rey = stRoadOppLine(j).enPoint.ptY * -1
                Dim p2 As New Pen(Color.Blue, 2)
                If rx = 0 And ry = 0 Or rex = 0 And rey = 0 Then

                Else
                    '点を拡大して最終的に座標を書き込む
                    '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                    Sx = rx      '- MvX
                    Sy = ry      '- MvY
                    Ex = rex      '- MvX
                    Ey = rey      '- MvY
                    '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                    Sx = (Sx / SclI - MvX)       '始点表示座標のX軸方向変換
                    Sy = (Sy / SclI - MvY)    '始点表示座標のY軸方向変換
                    Ex = (Ex / SclI - MvX)       '終点表示座標X軸の変換
                    Ey = (Ey / SclI - MvY)    '終点表示座標Y軸の変換
                    wG.DrawLine(p2, Sx, Sy, Ex, Ey)
                End If

                p2.Dispose()
            Next j

        End If

        If OpnFlg = 5 Then

            ' Same road drawing and run-based label shift as in OpnFlg 3, but without the
            ' stRoadPnt segment.
            If TotalCnt > -1 Then     '新幅員読込み時道路データ表示　区間中にダブり道路１つでも含まれていた時の処理

                NumCnt = 0
                For j = 0 To TotalCnt

                    rx = stRoadType(j).StPoint.ptX '始点の座標…ＸＹ反転
                    ry = stRoadType(j).StPoint.ptY * -1
                    rex = stRoadType(j).EnPoint.ptX '終点の座標…ＸＹ反転
                    rey = stRoadType(j).EnPoint.ptY * -1
                    Dim p2 As New Pen(Color.Blue, 2)

                    '点を拡大して最終的に座標を書き込む
                    '拡大率は基本的に変化ないのだけど対応可能なように残しておく
                    Sx = rx          '- MvX
                    Sy = ry          '- MvY
                    Ex = rex          '- MvX
                    Ey = rey          '- MvY
                    '拡大率(旧表示率変数を新表示率で置換)と表示座標のX軸方向変換
                    Sx = (Sx / SclI - MvX)       '始点表示座標のX軸方向変換
                    Sy = (Sy / SclI - MvY)  '始点表示座標のY軸方向変換
                    Ex = (Ex / SclI - MvX)       '終点表示座標X軸の変換
                    Ey = (Ey / SclI - MvY)  '終点表示座標Y軸の変換
                    wG.DrawLine(p2, Sx, Sy, Ex, Ey)

                    ' Overlapping entries get a comma prefix and the growing offset, so their
                    ' labels line up after the first label of the run instead of covering it.
                    If stRoadType(j).iBrdLapNum > -1 Then         'ダブり道路のNumberにカンマ識別子をつける
                        'ダブり道路と同じ識別子の道路のみ表示　ダブり道路が２箇所以上ないと単なる道路属性のリセットと同じで意味なし

                        NumCnt += 1
                        Pointn = ",No." & stRoadType(j).iBrdNum + 1
                        wG.DrawString(Pointn, fnt2, Brushes.Blue, (Sx + Ex) / 2 + (NumCnt * (Pointn.Length + 3) * WidthChar * 0.35), (Sy + Ey) / 2)
                    Else
                        Pointn = "No." & stRoadType(j).iBrdNum + 1
                        wG.DrawString(Pointn, fnt2, Brushes.Blue, (Sx + Ex) / 2, (Sy + Ey) / 2)
                        NumCnt = 0
                    End If

                    p2.Dispose()
                Next j
            End If
        End If
        ' The Graphics object and the font are released before the swap. The bitmap itself is
        ' handed to the PictureBox.
        wG.Dispose()
        fnt2.Dispose()
        ' The previous bitmap is disposed once the new one is shown.
        Dim OldImage As Image = MyPictureBox.Image
        ' The old image is read before the new one is assigned, so it is disposed only after the
        ' box no longer refers to it.
        MyPictureBox.Image = Mcl
        If OldImage IsNot Nothing Then OldImage.Dispose()

    End Sub


End Class
