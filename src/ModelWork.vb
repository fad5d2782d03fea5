' Provides 2D vector helpers (difference, unit length, rotation, direction angle, turning angle,
' perpendiculars), a segment-to-polygon converter that records turning angles, a polygon area
' calculation, and a routine that joins a closed chain of segments into a continuous outline. The
' vector helpers are pure functions, and LinetoPoly and AreaCal work only on the arrays passed to
' them. MinashisenKetsugou takes no parameters and instead reads and rewrites stLineC, dLoadWide,
' iLine and their "2" companions. Its callers must fill those arrays so they line up by index
' first, and afterwards read the joined result from stLineC, stLineM, dLoadWide2 and iLine2.
' CngFlg selects which of two preparation paths it runs first.
Partial Public Class ModelWork


    Public MyPictureBoxDraw As New PictureBoxDraw
    Public NewTextWork As New TextWork

    ''' <summary>
    ''' When 1, MinashisenKetsugou first expands iLine to match dLoadWide and removes TAPER entries;
    ''' any other value makes it take dLoadWide from dLoadWideS instead.
    ''' </summary>
    Public Property CngFlg As Integer = 0
    Public Property HeisaFlg As Integer = 0

    ''' <summary>
    ''' π, computed as 4·atan(1); LinetoPoly uses it for its angle wrapping.
    ''' </summary>
    Private PI As Double = Math.Atan(1) * 4

    ''' <summary>
    ''' ラインの線分をベクトルに変換 注意！変換なしだと、Y軸が逆に表示されます
    ''' </summary>

    Public Function AxistoVector(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Hairetsu.Vector

        ' Returns end minus start, e.g. (1,2)→(4,6) gives (3,4); no Y flip is applied here, so
        ' with a downward screen Y axis a positive Y component points down.
        Dim vResult As Hairetsu.Vector
        vResult.X = (X2 - X1)
        vResult.Y = (Y2 - Y1)

        AxistoVector = vResult

    End Function

    ''' <summary>
    ''' vectorの単位ベクトルを求める
    ''' </summary>
    ''' <param name="vec">ベクトル</param>
    Public Function VectortoUnit(ByRef vec As Hairetsu.Vector) As Hairetsu.Vector

        ' Scales to length 1 by dividing by the Euclidean length, e.g. (3,4) has length 5 and
        ' gives (0.6,0.8). A zero-length input skips the division and returns vResult with its
        ' fields never assigned, i.e. the default Vector. vec is passed ByRef but is not changed.
        Dim Len As Double = Math.Sqrt(vec.X ^ 2 + vec.Y ^ 2)
        Dim vResult As Hairetsu.Vector
        If (Len > 0) Then
            vResult.X = vec.X / Len
            vResult.Y = vec.Y / Len
        End If
        VectortoUnit = vResult

    End Function

    ''' <summary>
    ''' ベクトルを角度分回転する関数
    ''' </summary>
    Public Function VctRotation(ByVal vec As Hairetsu.Vector, ByVal R As Double) As Hairetsu.Vector

        Dim vResult As Hairetsu.Vector

        ' Standard 2D rotation by R radians, counterclockwise in Y-up axes, so with Y pointing
        ' down on screen the turn appears clockwise. Example: (1,0) with R = π/2 gives (cos π/2,
        ' 1), which is (0,1) up to rounding.
        vResult.X = vec.X * Math.Cos(R) - vec.Y * Math.Sin(R)
        vResult.Y = vec.X * Math.Sin(R) + vec.Y * Math.Cos(R)

        VctRotation = vResult

    End Function


    '' ============================================================================
    ''   関数名 : SegAngfrmOrgn
    ''   処理   : 原点とVEC1との角度を求める
    ''   引数   : vec1() -- 原点とVEC1
    ''   戻り値 : 角度
    ''   注意 :　Y軸が下向きなので注意
    '' ============================================================================
    Public Function SegAngfrmOrgn(ByVal vec As Hairetsu.Vector) As Double

        ' Returns the direction of vec in radians in the range [0, 2π), measured from +X toward
        ' +Y; with Y down on screen this runs clockwise. The zero vector falls into the X = 0
        ' branch with Y not positive and returns 1.5π.
        Dim pai As Double = Math.Atan(1) * 4
        Dim myAng As Double = 0
        If (Math.Abs(vec.X) = 0) Then
            If (vec.Y > 0) Then
                myAng = pai * 0.5 'Y方向が正値の場合
            Else
                myAng = pai * 1.5 'Y方向が負値の場合
            End If
        ElseIf (Math.Abs(vec.Y) = 0) Then
            If (vec.X > 0) Then
                myAng = 0 'X方向が正値の場合
            Else
                myAng = pai 'X方向が負値の場合
            End If
        Else
            ' Here neither component is zero, so atan of Y/X in absolute value is a reference
            ' angle strictly between 0 and π/2, and the quadrant tests below place it. Example:
            ' (-1,-1) has reference π/4 and becomes π/4 + π = 5π/4; (1,-1) becomes 2π - π/4 =
            ' 7π/4.
            myAng = Math.Abs(Math.Atan(vec.Y / vec.X)) 'X方向、Y方向ともに正値の場合
            '第１象限 X方向、Y方向ともに正値の場合
            '第２象限 X方向負値、Y方向正値の場合
            '第３象限 X方向、Y方向ともに負値の場合
            '第４象限 X方向正値、Y方向負値の場合
            If ((vec.X < 0) And (vec.Y >= 0)) Then
                myAng = pai - myAng
            ElseIf ((vec.X >= 0) And (vec.Y < 0)) Then
                myAng = 2 * pai - myAng
            ElseIf ((vec.X < 0) And (vec.Y < 0)) Then
                myAng += pai '下向きY軸が逆のため
            End If
        End If
        SegAngfrmOrgn = myAng

    End Function

    ''' <summary>
    ''' Vecが移動する角度を求める関数
    ''' </summary>
    ''' <param name="vec1">前側のベクトル</param>
    ''' <param name="vec2">次のベクトル</param>
    Public Function SegAngle(ByVal vec1 As Hairetsu.Vector, ByVal vec2 As Hairetsu.Vector) As Double

        ' Returns the angle from the reversed direction of vec1 to the direction of vec2, in (0,
        ' 2π]. A straight continuation such as vec1 = vec2 = (1,0) gives π; vec1 = (1,0), vec2 =
        ' (0,1) gives π/2 - π = -π/2, wrapped to 3π/2; a full reversal gives 2π rather than 0.
        Dim myAng As Double
        Dim pai As Double = Math.Atan(1) * 4
        Dim kkap As Double

        Dim tempAng1 As Double = SegAngfrmOrgn(vec1)
        Dim tempAng2 As Double = SegAngfrmOrgn(vec2)

        ' kkap is the back direction of vec1: its angle plus π, pulled back by 2π when it passes
        ' 2π. An angle of exactly π is not pulled back, leaving kkap = 2π.
        If (tempAng1 + pai > pai * 2) Then '現在の線分ベクトルより180度移動した場合
            kkap = tempAng1 + pai - pai * 2
        Else
            kkap = tempAng1 + pai
        End If
        ' tempAng2 - kkap lies above -2π in every case except tempAng2 = 0 with kkap = 2π, where
        ' it is exactly -2π; the +4π branch turns that into 2π, so every path ends in (0, 2π].
        If (tempAng2 - kkap > 0) Then
            myAng = (tempAng2 - kkap) 'ベクトルは時計周りに変わるため
        ElseIf (tempAng2 - kkap > -2 * pai) Then '時計回りに曲げる場合
            myAng = (tempAng2 - kkap) + 2 * pai
        Else
            myAng = (tempAng2 - kkap) + 4 * pai
        End If

        SegAngle = myAng

    End Function

    '' ============================================================================
    ''   関数名 : NormalVectorR
    ''   戻り値 : 法線ベクトル
    '' ============================================================================
    Public Function NormalVectorR(ByVal vec As Hairetsu.Vector) As Hairetsu.Vector

        ' Gives (Y, -X), the vector turned -90° in Y-up axes with the same length, e.g. (1,0)
        ' gives (0,-1); the zero and axis-aligned branches produce the same values as the general
        ' one apart from the sign of zero.
        If ((vec.X = 0) And (vec.Y = 0)) Then
            NormalVectorR.X = 0
            NormalVectorR.Y = 0
        ElseIf (vec.X = 0) Then
            NormalVectorR.X = vec.Y
            NormalVectorR.Y = 0
        ElseIf (vec.Y = 0) Then
            NormalVectorR.X = 0
            NormalVectorR.Y = vec.X * (-1)
        Else
            NormalVectorR.X = vec.Y 'X方向の戻り値
            NormalVectorR.Y = vec.X * (-1) 'Y方向の戻り値
        End If

    End Function


    '' ============================================================================
    ''   関数名 : NormalVectorL
    ''   引数   : vec   -- ベクトルの作成
    ''   戻り値 : 法線ベクトル
    '' ============================================================================
    Public Function NormalVectorL(ByVal vec As Hairetsu.Vector) As Hairetsu.Vector

        ' Gives (-Y, X), the opposite of NormalVectorR, turned +90° in Y-up axes, e.g. (1,0) gives
        ' (0,1); as there, the special branches match the general formula apart from the sign of
        ' zero.
        If ((vec.X = 0) And (vec.Y = 0)) Then
            NormalVectorL.X = 0
            NormalVectorL.Y = 0
        ElseIf (vec.X = 0) Then
            NormalVectorL.X = vec.Y * (-1)
            NormalVectorL.Y = 0
        ElseIf (vec.Y = 0) Then
            NormalVectorL.X = 0
            NormalVectorL.Y = vec.X
        Else
            NormalVectorL.X = vec.Y * (-1) 'X方向の戻り値
            NormalVectorL.Y = vec.X 'Y方向の戻り値
        End If


    End Function

    ''' <summary>
    ''' vlineをポリゴンに変形する関数
    ''' </summary>
    ''' <param name="iLine">元のベクトル</param>
    ''' <param name="stPoly">ポリゴン用ベクトル　配列事前定義必要</param>
    Public Function LinetoPoly(ByVal iLine() As Hairetsu.Line, ByRef stPoly() As Hairetsu.Polygon)

        Dim MaxDim As Integer = iLine.Count - 1 'ベクトルの数　-　１
        Dim i As Integer
        Dim StartX As Double
        Dim StartY As Double
        Dim EndX As Double
        Dim EndY As Double
        Dim gap1 As Double 'ベクトルの差
        ' AngVec(i) holds the direction angle of line i as returned by MyCal.SegAngfrmOrgn for its
        ' endpoints; each inAngle is computed from two neighbouring entries.
        Dim AngVec(MaxDim) As Double 'ベクトルの配列

        i = 0 '軸線の最初のベクトル
        StartX = iLine(0).stPoint.ptX
        StartY = iLine(0).stPoint.ptY
        EndX = iLine(0).enPoint.ptX
        EndY = iLine(0).enPoint.ptY
        stPoly(0).stPoint.ptX = StartX
        stPoly(0).stPoint.ptY = StartY
        stPoly(0).enPoint.ptX = EndX
        stPoly(0).enPoint.ptY = EndY
        AngVec(0) = MyCal.SegAngfrmOrgn(StartX, StartY, EndX, EndY) 'ベクトルの角度
        For i = 1 To MaxDim - 1

            StartX = iLine(i).stPoint.ptX
            StartY = iLine(i).stPoint.ptY
            EndX = iLine(i).enPoint.ptX
            EndY = iLine(i).enPoint.ptY
            stPoly(i).stPoint.ptX = StartX
            stPoly(i).stPoint.ptY = StartY
            stPoly(i).enPoint.ptX = EndX
            stPoly(i).enPoint.ptY = EndY
            AngVec(i) = MyCal.SegAngfrmOrgn(StartX, StartY, EndX, EndY) 'ベクトルの角度
            If ((AngVec(i - 1) + PI > PI * 2)) Then '現在の線分ベクトルより180度移動した場合
                gap1 = AngVec(i - 1) + PI - PI * 2
            Else
                gap1 = AngVec(i - 1) + PI
            End If
            ' Same wrapping as SegAngle: e.g. AngVec(i-1) = 0 gives gap1 = π, and AngVec(i) = π/2
            ' then gives π/2 - π = -π/2, stored as 3π/2; a straight continuation stores π.
            If (AngVec(i) - gap1 > 0) Then
                stPoly(i).inAngle = (AngVec(i) - gap1) 'ベクトルは時計周りに変わるため
            ElseIf (AngVec(i) - gap1 > -2 * PI) Then '時計回りに曲げる場合
                stPoly(i).inAngle = (AngVec(i) - gap1) + 2 * PI
            Else
                stPoly(i).inAngle = (AngVec(i) - gap1) + 4 * PI
            End If

        Next i

        '最後と最初
        i = MaxDim
        StartX = iLine(MaxDim).stPoint.ptX
        StartY = iLine(MaxDim).stPoint.ptY
        EndX = iLine(MaxDim).enPoint.ptX
        EndY = iLine(MaxDim).enPoint.ptY
        stPoly(MaxDim).stPoint.ptX = StartX
        stPoly(MaxDim).stPoint.ptY = StartY
        stPoly(MaxDim).enPoint.ptX = EndX
        stPoly(MaxDim).enPoint.ptY = EndY
        AngVec(MaxDim) = MyCal.SegAngfrmOrgn(StartX, StartY, EndX, EndY) 'ベクトルの角度
        If ((AngVec(MaxDim - 1) + PI > PI * 2)) Then '現在の線分ベクトルより180度移動した場合
            gap1 = AngVec(MaxDim - 1) + PI - PI * 2 + PI * 2
        Else
            gap1 = AngVec(MaxDim - 1) + PI
        End If
        If (AngVec(MaxDim) - gap1 > 0) Then
            stPoly(MaxDim).inAngle = (AngVec(MaxDim) - gap1) 'ベクトルは時計周りに変わるため
        ElseIf (AngVec(MaxDim) - gap1 > -2 * PI) Then '時計回りに曲げる場合
            stPoly(MaxDim).inAngle = (AngVec(MaxDim) - gap1) + 2 * PI
        Else
            stPoly(MaxDim).inAngle = (AngVec(MaxDim) - gap1) + 4 * PI
        End If
        If ((AngVec(MaxDim) + PI > PI * 2)) Then '現在の線分ベクトルより180度移動した場合
            gap1 = AngVec(MaxDim) + PI - PI * 2
        Else
            gap1 = AngVec(MaxDim) + PI
        End If
        If (AngVec(0) - gap1 > 0) Then
            stPoly(0).inAngle = (AngVec(0) - gap1) 'ベクトルは時計周りに変わるため
        ElseIf (AngVec(0) - gap1 > -2 * PI) Then '時計回りに曲げる場合
            stPoly(0).inAngle = (AngVec(0) - gap1) + 2 * PI
        Else
            stPoly(0).inAngle = (AngVec(0) - gap1) + 4 * PI
        End If


    End Function

    ''' <summary>
    ''' ライン要素で面積を求める
    ''' </summary>
    ''' <param name="stLine">　ライン要素</param>
    Public Function AreaCal(ByVal stLine() As Hairetsu.Line) As Double

        ' Uses the shoelace formula in the form ½·Σ x_i·(y_{i+1} - y_{i-1}) over the start point
        ' of each line with wrapping indices; end points are not read, so the result is the signed
        ' area of the polygon through the start points. It is positive for counterclockwise order
        ' in Y-up axes, which appears clockwise on a Y-down screen. An empty array returns 0; a
        ' single line fails on stLine(i + 1).
        Dim ptX As Double
        Dim prvY As Double '前の頂点
        Dim nxtY As Double '帯の頂点
        ' 領域を閉じる
        Dim area As Double = 0
        Dim i As Integer
        For i = 0 To stLine.Count - 1

            ' Vertex 0 takes its previous Y from the last vertex, and the last vertex takes its
            ' next Y from vertex 0. Example: start points (0,0),(1,0),(1,1),(0,1) give 0 + 1·(1-0)
            ' + 1·(1-0) + 0 = 2, so the area is 1.
            If (i = 0) Then

                ptX = stLine(i).stPoint.ptX
                prvY = stLine(stLine.Count - 1).stPoint.ptY '最終
                nxtY = stLine(i + 1).stPoint.ptY '次

            Else If (i < stLine.Count - 1) Then

                ptX = stLine(i).stPoint.ptX
                prvY = stLine(i - 1).stPoint.ptY '１つ前
                nxtY = stLine(i + 1).stPoint.ptY '次

            Else

                ptX = stLine(stLine.Count - 1).stPoint.ptX
                prvY = stLine(stLine.Count - 2).stPoint.ptY '最終から1つ前
                nxtY = stLine(0).stPoint.ptY '次はアイテム０番

            End If
            ' 面積を求める
            area += ptX * (nxtY - prvY)

        Next i
        AreaCal = area / 2.0

    End Function

    ''' <summary>
    ''' Joins the closed chain of segments in stLineC into a continuous outline. Each pair of
    ''' neighbours whose endpoints do not already meet within 0.0001 is extended or trimmed to the
    ''' intersection of their lines; but when bRoadMinashInt is not 1 and exactly one of the two
    ''' dLoadWide values is above 1, the gap is kept and a bridging segment with dLoadWide2 = 2 is
    ''' inserted between them.
    ''' </summary>
    Sub MinashisenKetsugou()

        Dim i As Integer
        Dim ptX1 As Double
        Dim ptY1 As Double
        Dim ptX2 As Double
        Dim ptY2 As Double
        Dim ptX3 As Double
        Dim ptY3 As Double
        Dim ptX4 As Double
        Dim ptY4 As Double

        Dim i2 As Integer
        Dim m1 As Double
        Dim a1 As Double
        Dim m2 As Double
        Dim a2 As Double
        Dim kTotal As Integer
        Dim kSkip As Integer
        Dim kk1 As Integer
        Dim KoBai() As Integer

        ' Preparation for CngFlg = 1: builds iLine2 aligned with dLoadWide, then drops TAPER
        ' entries from iLine2 and dLoadWide and cuts stLineC to the same count.
        If CngFlg = 1 Then

            kTotal = UBound(dLoadWide)
            ReDim iLine2(kTotal)
            kSkip = 0
            ' Entries with dLoadWide of 4 or more have no element of their own in iLine and reuse
            ' the element of the entry before them. Example: dLoadWide = [1,4,1] and iLine = [A,B]
            ' give iLine2 = [A,A,B]. Entry 0 must be below 4, or index -1 is read.
            For i = 0 To UBound(dLoadWide)
                If dLoadWide(i) >= 4 Then
                    iLine2(i) = iLine(i - 1 - kSkip)
                    kSkip = kSkip + 1
                Else
                    iLine2(i) = iLine(i - kSkip)
                End If
            Next

            kSkip = 0
            ' Compacts iLine2 in place by shifting each non-TAPER entry down by the number of
            ' TAPER entries seen so far; the target i - kSkip never lies ahead of i, so no unread
            ' entry is overwritten.
            For i = 0 To UBound(dLoadWide)
                If dLoadWide(i) = BorderType.TAPER Then
                    kSkip = kSkip + 1
                Else
                    iLine2(i - kSkip) = iLine2(i)
                End If
            Next
            ' kSkip now counts the TAPER entries, so the new upper bound is the old one minus that
            ' count.
            ReDim Preserve iLine2(kTotal - kSkip)

            kSkip = 0
            ' Same compaction applied to dLoadWide itself, testing the same values as the previous
            ' loop, so both arrays keep the same entries.
            For i = 0 To UBound(dLoadWide)
                If dLoadWide(i) <> BorderType.TAPER Then
                    dLoadWide(i - kSkip) = dLoadWide(i)
                Else
                    kSkip = kSkip + 1
                End If
            Next

            ReDim Preserve dLoadWide(kTotal - kSkip)
            ' stLineC is only cut at its end to the new count, not compacted, so the three arrays
            ' end with equal lengths.
            ReDim Preserve stLineC(kTotal - kSkip)
            ' Array assignment shares the reference; the later ReDim of iLine2 creates a new
            ' array, so iLine keeps this one.
            iLine = iLine2


        Else

            ' dLoadWide now refers to the same array as dLoadWideS; the code below only reads it.
            dLoadWide = dLoadWideS

        End If

        ' kTotal is the last segment index. stLineC2 receives the joined endpoints, and KoBai(i) =
        ' 1 marks a joint between segment i and the next (segment 0 for i = kTotal) that gets a
        ' bridging segment, with kk1 counting them.
        kTotal = UBound(stLineC)

        ReDim stLineC2(kTotal)
        ReDim KoBai(kTotal)
        kk1 = 0

        ' Each pass writes only the shared corner, stLineC2(i2).enPoint and stLineC2(i2 +
        ' 1).stPoint; the wrap step after the loop fills stLineC2(kTotal).enPoint and
        ' stLineC2(0).stPoint, so each endpoint is set once.
        For i2 = 0 To kTotal - 1 Step 1
            ptX1 = stLineC(i2).stPoint.ptX '「線」ため用0番目の開始座標
            ptY1 = stLineC(i2).stPoint.ptY '「線」ため用1番目の開始座標
            ptX2 = stLineC(i2).enPoint.ptX '「線」ため用0番目の終了座標
            ptY2 = stLineC(i2).enPoint.ptY '「線」ため用1番目の終了座標
            ptX3 = stLineC(i2 + 1).stPoint.ptX '「線」ため用2番目の開始座標
            ptY3 = stLineC(i2 + 1).stPoint.ptY '「線」ため用3番目の開始座標
            ptX4 = stLineC(i2 + 1).enPoint.ptX '「線」ため用2番目の終了座標
            ptY4 = stLineC(i2 + 1).enPoint.ptY '「線」ため用3番目の終了座標

            ' Endpoints closer than 0.0001 in both X and Y count as already joined and are copied
            ' unchanged.
            If Math.Abs(ptX2 - ptX3) < 0.0001 And Math.Abs(ptY2 - ptY3) < 0.0001 Then
                stLineC2(i2).enPoint.ptX = ptX2
                stLineC2(i2 + 1).stPoint.ptX = ptX3
                stLineC2(i2).enPoint.ptY = ptY2
                stLineC2(i2 + 1).stPoint.ptY = ptY3
            Else

                ' With bRoadMinashInt = 1 the joint is always moved to the intersection; otherwise
                ' the dLoadWide test below can keep the gap instead.
                If bRoadMinashInt = 1 Then
                    If (ptX2 <> ptX1) And (ptX4 <> ptX3) Then

                        ' Slope m and intercept a of each line; a is the average of y - m·x at
                        ' both ends. The corner is where m1·x + a1 = m2·x + a2. Example:
                        ' (0,0)-(2,0) gives m1 = 0, a1 = 0; (3,1)-(4,3) gives m2 = 2, a2 = -5; x =
                        ' (-5 - 0)/(0 - 2) = 2.5 and y = 0, so the first segment is extended to
                        ' (2.5,0) and the second starts there.
                        m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                        a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2
                        m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                        a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                        ' Slopes within 0.0001 count as parallel, and both segments meet at the
                        ' first segment's end point instead of dividing by a near-zero m1 - m2.
                        If Math.Abs(m1 - m2) < 0.0001 Then
                            stLineC2(i2).enPoint.ptX = ptX2
                            stLineC2(i2 + 1).stPoint.ptX = ptX2
                            stLineC2(i2).enPoint.ptY = ptY2
                            stLineC2(i2 + 1).stPoint.ptY = ptY2
                        Else
                            stLineC2(i2).enPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                            stLineC2(i2 + 1).stPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                            stLineC2(i2).enPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                            stLineC2(i2 + 1).stPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                        End If

                    ElseIf ((ptX2 - ptX1) = 0) And (ptX4 <> ptX3) Then

                        ' A vertical first segment (exactly equal X) meets the second line at x =
                        ' ptX1.
                        m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                        a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                        stLineC2(i2).enPoint.ptX = ptX1
                        stLineC2(i2 + 1).stPoint.ptX = ptX1
                        stLineC2(i2).enPoint.ptY = m2 * ptX1 + a2
                        stLineC2(i2 + 1).stPoint.ptY = m2 * ptX1 + a2

                    ElseIf ((ptX4 - ptX3) = 0) And (ptX2 - ptX1 <> 0) Then

                        ' A vertical second segment meets the first line at x = ptX3.
                        m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                        a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2

                        stLineC2(i2).enPoint.ptX = ptX3
                        stLineC2(i2 + 1).stPoint.ptX = ptX3
                        stLineC2(i2).enPoint.ptY = m1 * ptX3 + a1
                        stLineC2(i2 + 1).stPoint.ptY = m1 * ptX3 + a1

                    Else
                        ' Both segments vertical: they meet at the first segment's end point.
                        stLineC2(i2).enPoint.ptX = ptX2
                        stLineC2(i2 + 1).stPoint.ptX = ptX2
                        stLineC2(i2).enPoint.ptY = ptY2
                        stLineC2(i2 + 1).stPoint.ptY = ptY2
                    End If
                Else
                    ' Exactly one of the two neighbours has dLoadWide above 1: both ends stay
                    ' where they are and the joint is flagged so a bridging segment is inserted
                    ' later.
                    If ((dLoadWide(i2) > 1) And (dLoadWide(i2 + 1) <= 1)) Or ((dLoadWide(i2) <= 1) And (dLoadWide(i2 + 1) > 1)) Then
                        stLineC2(i2).enPoint.ptX = ptX2
                        stLineC2(i2 + 1).stPoint.ptX = ptX3
                        stLineC2(i2).enPoint.ptY = ptY2
                        stLineC2(i2 + 1).stPoint.ptY = ptY3
                        kk1 = kk1 + 1
                        KoBai(i2) = 1
                    Else

                        ' Otherwise the same intersection rules as in the bRoadMinashInt = 1
                        ' branch apply.
                        If (ptX2 <> ptX1) And (ptX4 <> ptX3) Then

                            m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                            a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2
                            m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                            a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                            If Math.Abs(m1 - m2) < 0.0001 Then
                                stLineC2(i2).enPoint.ptX = ptX2
                                stLineC2(i2 + 1).stPoint.ptX = ptX2
                                stLineC2(i2).enPoint.ptY = ptY2
                                stLineC2(i2 + 1).stPoint.ptY = ptY2
                            Else
                                stLineC2(i2).enPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                                stLineC2(i2 + 1).stPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                                stLineC2(i2).enPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                                stLineC2(i2 + 1).stPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                            End If

                        ElseIf ((ptX2 - ptX1) = 0) And (ptX4 <> ptX3) Then

                            m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                            a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                            stLineC2(i2).enPoint.ptX = ptX1
                            stLineC2(i2 + 1).stPoint.ptX = ptX1
                            stLineC2(i2).enPoint.ptY = m2 * ptX1 + a2
                            stLineC2(i2 + 1).stPoint.ptY = m2 * ptX1 + a2

                        ElseIf ((ptX4 - ptX3) = 0) And (ptX2 - ptX1 <> 0) Then

                            m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                            a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2

                            stLineC2(i2).enPoint.ptX = ptX3
                            stLineC2(i2 + 1).stPoint.ptX = ptX3
                            stLineC2(i2).enPoint.ptY = m1 * ptX3 + a1
                            stLineC2(i2 + 1).stPoint.ptY = m1 * ptX3 + a1

                        Else

                            stLineC2(i2).enPoint.ptX = ptX2
                            stLineC2(i2 + 1).stPoint.ptX = ptX2
                            stLineC2(i2).enPoint.ptY = ptY2
                            stLineC2(i2 + 1).stPoint.ptY = ptY2

                        End If
                    End If

                End If
            End If

        Next i2

        i2 = kTotal

        ' The closing joint pairs the last segment with segment 0 under the same rules; with a
        ' single segment, kTotal is 0 and the segment is paired with itself.
        ptX1 = stLineC(kTotal).stPoint.ptX '「線」ため用0番目の開始座標
        ptY1 = stLineC(kTotal).stPoint.ptY '「線」ため用1番目の開始座標
        ptX2 = stLineC(kTotal).enPoint.ptX '「線」ため用0番目の終了座標
        ptY2 = stLineC(kTotal).enPoint.ptY '「線」ため用1番目の終了座標
        ptX3 = stLineC(0).stPoint.ptX '「線」ため用2番目の開始座標
        ptY3 = stLineC(0).stPoint.ptY '「線」ため用3番目の開始座標
        ptX4 = stLineC(0).enPoint.ptX '「線」ため用2番目の終了座標
        ptY4 = stLineC(0).enPoint.ptY '「線」ため用3番目の終了座標

        If Math.Abs(ptX2 - ptX3) < 0.0001 And Math.Abs(ptY2 - ptY3) < 0.0001 Then
            stLineC2(kTotal).enPoint.ptX = ptX2
            stLineC2(0).stPoint.ptX = ptX3
            stLineC2(kTotal).enPoint.ptY = ptY2
            stLineC2(0).stPoint.ptY = ptY3
        Else

            If bRoadMinashInt = 1 Then
                If (ptX2 <> ptX1) And (ptX4 <> ptX3) Then

                    m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                    a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2
                    m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                    a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                    If Math.Abs(m1 - m2) < 0.0001 Then
                        stLineC2(kTotal).enPoint.ptX = ptX2
                        stLineC2(0).stPoint.ptX = ptX2
                        stLineC2(kTotal).enPoint.ptY = ptY2
                        stLineC2(0).stPoint.ptY = ptY2
                    Else
                        stLineC2(kTotal).enPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                        stLineC2(0).stPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                        stLineC2(kTotal).enPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                        stLineC2(0).stPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                    End If

                ElseIf ((ptX2 - ptX1) = 0) And (ptX4 <> ptX3) Then

                    m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                    a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                    stLineC2(kTotal).enPoint.ptX = ptX1
                    stLineC2(0).stPoint.ptX = ptX1
                    stLineC2(kTotal).enPoint.ptY = m2 * ptX1 + a2
                    stLineC2(0).stPoint.ptY = m2 * ptX1 + a2

                ElseIf ((ptX4 - ptX3) = 0) And (ptX2 - ptX1 <> 0) Then

                    m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                    a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2

                    stLineC2(kTotal).enPoint.ptX = ptX3
                    stLineC2(0).stPoint.ptX = ptX3
                    stLineC2(kTotal).enPoint.ptY = m1 * ptX3 + a1
                    stLineC2(0).stPoint.ptY = m1 * ptX3 + a1

                Else
                    stLineC2(kTotal).enPoint.ptX = ptX2
                    stLineC2(0).stPoint.ptX = ptX2
                    stLineC2(kTotal).enPoint.ptY = ptY2
                    stLineC2(0).stPoint.ptY = ptY2
                End If
            Else
                ' Flags KoBai(kTotal), so the bridge is inserted after the last segment and runs
                ' to the start of segment 0.
                If ((dLoadWide(kTotal) > 1) And (dLoadWide(0) <= 1)) Or ((dLoadWide(kTotal) <= 1) And (dLoadWide(0) > 1)) Then
                    stLineC2(kTotal).enPoint.ptX = ptX2
                    stLineC2(0).stPoint.ptX = ptX3
                    stLineC2(kTotal).enPoint.ptY = ptY2
                    stLineC2(0).stPoint.ptY = ptY3
                    kk1 = kk1 + 1
                    KoBai(kTotal) = 1
                Else

                    If (ptX2 <> ptX1) And (ptX4 <> ptX3) Then

                        m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                        a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2
                        m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                        a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                        If Math.Abs(m1 - m2) < 0.0001 Then
                            stLineC2(kTotal).enPoint.ptX = ptX2
                            stLineC2(0).stPoint.ptX = ptX2
                            stLineC2(kTotal).enPoint.ptY = ptY2
                            stLineC2(0).stPoint.ptY = ptY2
                        Else
                            stLineC2(kTotal).enPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                            stLineC2(0).stPoint.ptX = (a2 - a1) / (m1 - m2) 'xp0
                            stLineC2(kTotal).enPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                            stLineC2(0).stPoint.ptY = (m1 * a2 - m2 * a1) / (m1 - m2) 'yp0
                        End If

                    ElseIf ((ptX2 - ptX1) = 0) And (ptX4 <> ptX3) Then

                        m2 = (ptY4 - ptY3) / (ptX4 - ptX3)
                        a2 = (ptY3 + ptY4 - m2 * (ptX3 + ptX4)) / 2

                        stLineC2(kTotal).enPoint.ptX = ptX1
                        stLineC2(0).stPoint.ptX = ptX1
                        stLineC2(kTotal).enPoint.ptY = m2 * ptX1 + a2
                        stLineC2(0).stPoint.ptY = m2 * ptX1 + a2

                    ElseIf ((ptX4 - ptX3) = 0) And (ptX2 - ptX1 <> 0) Then

                        m1 = (ptY2 - ptY1) / (ptX2 - ptX1)
                        a1 = (ptY1 + ptY2 - m1 * (ptX1 + ptX2)) / 2

                        stLineC2(kTotal).enPoint.ptX = ptX3
                        stLineC2(0).stPoint.ptX = ptX3
                        stLineC2(kTotal).enPoint.ptY = m1 * ptX3 + a1
                        stLineC2(0).stPoint.ptY = m1 * ptX3 + a1

                    Else

                        stLineC2(kTotal).enPoint.ptX = ptX2
                        stLineC2(0).stPoint.ptX = ptX2
                        stLineC2(kTotal).enPoint.ptY = ptY2
                        stLineC2(0).stPoint.ptY = ptY2

                    End If
                End If
            End If

        End If

        ' stLineC grows by one slot per flagged joint; dLoadWide2 and iLine2 are new arrays of the
        ' final size. stLineC2 has been a separate array since its ReDim, so overwriting stLineC
        ' below does not disturb the source.
        ReDim Preserve stLineC(UBound(stLineC) + kk1)
        ReDim dLoadWide2(kTotal + kk1)
        ReDim iLine2(kTotal + kk1)

        kk1 = 0

        ' Each segment lands at i2 + kk1, where kk1 counts bridges already inserted. Example:
        ' three segments with only KoBai(0) = 1 give segment 0, bridge, segment 1, segment 2 at
        ' indexes 0 to 3. dLoadWide and iLine are read at every index up to kTotal, so both need
        ' at least kTotal + 1 elements.
        For i2 = 0 To kTotal

            If KoBai(i2) = 1 Then

                stLineC(i2 + kk1) = stLineC2(i2)
                dLoadWide2(i2 + kk1) = CInt(dLoadWide(i2))
                iLine2(i2 + kk1) = iLine(i2)

                If i2 <> kTotal Then
                    ' The bridge runs from the end of segment i2 to the start of the following
                    ' segment, or of segment 0 after the last one.
                    stLineC(i2 + 1 + kk1).stPoint.ptX = stLineC2(i2).enPoint.ptX
                    stLineC(i2 + 1 + kk1).stPoint.ptY = stLineC2(i2).enPoint.ptY
                    stLineC(i2 + 1 + kk1).enPoint.ptX = stLineC2(i2 + 1).stPoint.ptX
                    stLineC(i2 + 1 + kk1).enPoint.ptY = stLineC2(i2 + 1).stPoint.ptY
                Else
                    stLineC(i2 + 1 + kk1).stPoint.ptX = stLineC2(kTotal).enPoint.ptX
                    stLineC(i2 + 1 + kk1).stPoint.ptY = stLineC2(kTotal).enPoint.ptY
                    stLineC(i2 + 1 + kk1).enPoint.ptX = stLineC2(0).stPoint.ptX
                    stLineC(i2 + 1 + kk1).enPoint.ptY = stLineC2(0).stPoint.ptY
                End If

                dLoadWide2(i2 + 1 + kk1) = 2


                ' The bridge takes its iLine element from whichever neighbour has dLoadWide above
                ' 1: the following segment when the current one is 1 or below, else the current
                ' one.
                If dLoadWide(i2) <= 1 Then
                    If i2 <> kTotal Then
                        iLine2(i2 + 1 + kk1) = iLine(i2 + 1)
                    Else
                        iLine2(i2 + 1 + kk1) = iLine(0)
                    End If
                Else
                    iLine2(i2 + 1 + kk1) = iLine(i2)
                End If

                kk1 = kk1 + 1
            Else

                stLineC(i2 + kk1) = stLineC2(i2)
                dLoadWide2(i2 + kk1) = CInt(dLoadWide(i2))
                iLine2(i2 + kk1) = iLine(i2)

            End If

        Next i2

        ' stLineC, stLineC2 and stLineM now refer to the same array, so a later change through any
        ' one is seen through all three. dLoadWide and iLine keep the count from before the
        ' bridges were inserted.
        stLineC2 = stLineC
        stLineM = stLineC

    End Sub

End Class
