''' <summary>
''' Polygon routines that read and write shared arrays instead of returning results, except
''' AreaCal2, which returns the area of a closed point list and is reused by SansyaMain to test
''' ears. OffsetMake starts from the shared iLine outline. It shifts every line by SetBckDst,
''' rejoins and cleans the shifted pieces, then traces closed loops, leaving the largest in lnLst
''' and OffSqr. SolidMake joins stPolylineIn to stPolylineOt with two segments and splits the band
''' between them into stRange1 and stRange2. SansyaMain clips ears off a polygon into stTriAngle.
''' Throughout, a point at exactly (0, 0), or a start X of 0, marks an empty slot, so real geometry
''' at the origin is treated as blank.
''' </summary>
Module ModelWork2
    ''' <summary>
    ''' Atan(1) is π/4, so multiplying by 4 gives π. OffsetMake compares SegAngle results against
    ''' it.
    ''' </summary>
    Dim PI As Double = Math.Atan(1) * 4

    ''' <summary>
    ''' Area of a closed polygon by the shoelace sum in the form Σ x_i·(y_{i+1} − y_{i−1}); the
    ''' neighbours of the first and last points wrap around. Example: the square
    ''' (0,0),(1,0),(1,1),(0,1) gives the terms 0, 1·(1−0), 1·(1−0) and 0. Their sum is 2, so the
    ''' area is 1. At least two points are needed, because the I = 0 branch reads index 1.
    ''' </summary>
    Public Function AreaCal2(PolyLine As Hairetsu.Point()) As Double
        Dim X, YMae, YAto, Area2 As Double
        Dim nP As Integer

        Area2 = 0
        ' nP is the last index, not the point count.
        nP = UBound(PolyLine)

        For I = 0 To nP
            ' The three branches differ only in how they pick neighbours: point 0 takes the last
            ' point as its predecessor, and point nP takes point 0 as its successor.
            If I = 0 Then
                X = PolyLine(I).ptX
                YMae = PolyLine(nP).ptY
                YAto = PolyLine(I + 1).ptY

            ElseIf I < nP Then
                X = PolyLine(I).ptX
                YMae = PolyLine(I - 1).ptY
                YAto = PolyLine(I + 1).ptY
            Else
                X = PolyLine(nP).ptX
                YMae = PolyLine(nP - 1).ptY
                YAto = PolyLine(0).ptY
            End If
            Area2 = Area2 + X * (YAto - YMae)
        Next

        ' Half the sum is the signed area. Math.Abs drops the sign, so clockwise and
        ' counter-clockwise lists give the same result.
        AreaCal2 = Math.Abs(Area2 / 2)
    End Function

    ''' <summary>
    ''' Builds an offset loop from iLine in stages. First it merges lines that continue one another.
    ''' It then shifts each line by SetBckDst and joins neighbours at their crossing (OfsLine3), and
    ''' drops shifted segments that no longer match their source line. Next it closes the gaps
    ''' between survivors (OfsLine5) and merges again (OfsLine4). From each starting line it walks
    ''' crossing to crossing until the path returns to its start. Distinct loop areas go to SqareSum
    ''' and lnLstSum, and the largest loop goes to lnLst and OffSqr. iLine itself is rewritten in
    ''' place.
    ''' </summary>
    Public Sub OffsetMake()
        Dim I, J, JMax, J2Max As Integer
        Dim K, K2Max, L, cnt3, CntOfs, JDGTP As Integer
        Dim stInPtX, stInPtY, enInPtX, enInPtY As Double
        Dim stOutPtX, stOutPtY, enOutPtX, enOutPtY As Double
        Dim stOofstX, stOofstY, enOofstX, enOofstY As Double
        Dim stOfF1X, stOfF1Y, enOfF1X, enOfF1Y As Double
        Dim stOfF2X, stOfF2Y, enOfF2X, enOfF2Y As Double
        Dim OfSin(), OfSin2() As Double
        Dim stCptX, stCptY, enCptX, enCptY As Double
        Dim stCfcX, stCfcY, enCfcX, enCfcY As Double
        Dim stOfsX, stOfsY As Double
        Dim V As Object
        Dim OfsLine3(), OfsLine4() As Hairetsu.Line
        Dim flgOfs As Integer
        Dim OfsLine5() As Hairetsu.Line
        Dim OffsetLine() As Hairetsu.Line
        Dim OofstDst, LengthMin, LengthMin2 As Single
        Dim SegAngL1, SegAngL2, OfsSqure2 As Double
        Dim J3, flgAI, GuTime As Integer
        Dim SiteziLine As Hairetsu.Line

        ' The merge pass runs exactly 11 times, since kaisuu only exceeds 10 after the eleventh
        ' pass. Each pass lets a line absorb at most one partner, so repeated passes let chains of
        ' three or more lines collapse.
        Dim kaisuu As Integer
        kaisuu = 0
        Do
            JDGTP = 0
            JMax = UBound(Hairetsu.iLine)
            For I = 0 To JMax
                stInPtX = Hairetsu.iLine(I).stPoint.ptX
                stInPtY = Hairetsu.iLine(I).stPoint.ptY
                enInPtX = Hairetsu.iLine(I).enPoint.ptX
                enInPtY = Hairetsu.iLine(I).enPoint.ptY

                K2Max = 0
                For J = 0 To JMax
                    stOutPtX = Hairetsu.iLine(J).stPoint.ptX
                    stOutPtY = Hairetsu.iLine(J).stPoint.ptY
                    enOutPtX = Hairetsu.iLine(J).enPoint.ptX
                    enOutPtY = Hairetsu.iLine(J).enPoint.ptY

                    If I <> J And Hairetsu.MyCal.JdgLineIncruding(stInPtX, stInPtY, enInPtX, enInPtY, stOutPtX, stOutPtY, enOutPtX, enOutPtY) = True Then
                        If Hairetsu.MyCal.JdgLineSegPointL(enInPtX,
                                                           enInPtY,
                                                           stOutPtX,
                                                           stOutPtY,
                                                           enOutPtX,
                                                           enOutPtY) = True _
                       And Hairetsu.MyCal.JdgLineSegPointL(stOutPtX,
                                                           stOutPtY,
                                                           stInPtX,
                                                           stInPtY,
                                                           enInPtX,
                                                           enInPtY) = True Then
                        Else
                            Exit For
                        End If
                        K2Max = 1
                        Hairetsu.iLine(JDGTP).stPoint.ptX = stInPtX
                        Hairetsu.iLine(JDGTP).stPoint.ptY = stInPtY
                        Hairetsu.iLine(JDGTP).enPoint.ptX = enOutPtX
                        Hairetsu.iLine(JDGTP).enPoint.ptY = enOutPtY
                        JDGTP = JDGTP + 1

                        If I < JMax Then
                            I = I + 1
                        Else
                            Exit For
                        End If
                        Exit For
                    End If
                Next J
                If K2Max = 0 Then
                    Hairetsu.iLine(JDGTP).stPoint.ptX = stInPtX
                    Hairetsu.iLine(JDGTP).stPoint.ptY = stInPtY
                    Hairetsu.iLine(JDGTP).enPoint.ptX = enInPtX
                    Hairetsu.iLine(JDGTP).enPoint.ptY = enInPtY
                    JDGTP = JDGTP + 1
                End If
            Next I
            ' Shrinks iLine to the JDGTP entries written. Example: six lines where I = 0 and I = 3
            ' merge (skipping 1 and 4) write entries from I = 0, 2, 3 and 5, so JDGTP is 4 and the
            ' new upper bound is 3.
            ReDim Preserve Hairetsu.iLine(JDGTP - 1)

            kaisuu = kaisuu + 1
            If kaisuu > 10 Then
                Exit Do
            End If
        Loop

        stInPtX = Hairetsu.iLine(JMax).stPoint.ptX
        stInPtY = Hairetsu.iLine(JMax).stPoint.ptY
        enInPtX = Hairetsu.iLine(JMax).enPoint.ptX
        enInPtY = Hairetsu.iLine(JMax).enPoint.ptY
        stOutPtX = Hairetsu.iLine(0).stPoint.ptX
        stOutPtY = Hairetsu.iLine(0).stPoint.ptY
        enOutPtX = Hairetsu.iLine(0).enPoint.ptX
        enOutPtY = Hairetsu.iLine(0).enPoint.ptY

        If I <> J And Hairetsu.MyCal.JdgLineIncruding(stInPtX, stInPtY, enInPtX, enInPtY, stOutPtX, stOutPtY, enOutPtX, enOutPtY) = True Then
            If Hairetsu.MyCal.JdgLineSegPointL(enInPtX,
                                                      enInPtY,
                                                      stOutPtX,
                                                      stOutPtY,
                                                      enOutPtX,
                                                      enOutPtY) = True _
                          And Hairetsu.MyCal.JdgLineSegPointL(stOutPtX,
                                                      stOutPtY,
                                                      stInPtX,
                                                      stInPtY,
                                                      enInPtX,
                                                      enInPtY) = True Then
                Hairetsu.iLine(JMax).stPoint.ptX = stInPtX
                Hairetsu.iLine(JMax).stPoint.ptY = stInPtY
                Hairetsu.iLine(JMax).enPoint.ptX = stOutPtX
                Hairetsu.iLine(JMax).enPoint.ptY = stOutPtY
            End If
        End If

        ' J2Max is the line count. OfsLine3 and OfsLine4 get twice that many slots, but the loop
        ' below fills only the first J2Max. The rest stay at (0,0) and are trimmed as blanks
        ' later. OfSin and OfSin2 are four-slot buffers for helper results.
        J2Max = UBound(Hairetsu.iLine) + 1
        ReDim OfsLine3(J2Max * 2 - 1)
        ReDim OfsLine4(J2Max * 2 - 1)
        ReDim OfSin(3)
        ReDim OfSin2(3)

        For J = 1 To J2Max
            stInPtX = Hairetsu.iLine(J - 1).stPoint.ptX
            stInPtY = Hairetsu.iLine(J - 1).stPoint.ptY
            enInPtX = Hairetsu.iLine(J - 1).enPoint.ptX
            enInPtY = Hairetsu.iLine(J - 1).enPoint.ptY

            ' OofstDst is a Single, so every shift uses SetBckDst at single precision.
            OofstDst = SetBckDst

            K = 0
            ' The first four values returned are taken, in order, as the shifted line's start X,
            ' start Y, end X and end Y.
            For Each V In Hairetsu.MyCal.VecParaMoveRight(stInPtX,
                                                          stInPtY,
                                                          enInPtX,
                                                          enInPtY,
                                                          OofstDst)
                OfSin(K) = V
                K = K + 1
            Next
            stOofstX = OfSin(0)
            stOofstY = OfSin(1)
            enOofstX = OfSin(2)
            enOofstY = OfSin(3)

            If J <> J2Max Then
                stOfF1X = Hairetsu.iLine(J - 1 + 1).stPoint.ptX
                stOfF1Y = Hairetsu.iLine(J - 1 + 1).stPoint.ptY
                enOfF1X = Hairetsu.iLine(J - 1 + 1).enPoint.ptX
                enOfF1Y = Hairetsu.iLine(J - 1 + 1).enPoint.ptY
                L = 0
                ' ReDim resets OfSin to zeros before it receives the next line's shifted copy.
                ReDim OfSin(3)
                For Each V In Hairetsu.MyCal.VecParaMoveRight(stOfF1X,
                                                              stOfF1Y,
                                                              enOfF1X,
                                                              enOfF1Y,
                                                              OofstDst)
                    OfSin(L) = V
                    L = L + 1
                Next
                stOfF2X = OfSin(0)
                stOfF2Y = OfSin(1)
                enOfF2X = OfSin(2)
                enOfF2Y = OfSin(3)

                ' If the two shifted lines already meet within 0.001 on each axis, that point is
                ' the corner. For example, ends at (5, 2) and (5.0004, 2) count as meeting, and
                ' (5, 2) is used. Otherwise the corner is the crossing that LineIntSecL returns.
                If Math.Abs(enOofstX - stOfF2X) < 0.001 _
                And Math.Abs(enOofstY - stOfF2Y) < 0.001 Then

                    OfsLine3(J - 1).enPoint.ptX = enOofstX
                    OfsLine3(J - 1).enPoint.ptY = enOofstY
                    OfsLine3(J - 1 + 1).stPoint.ptX = enOofstX
                    OfsLine3(J - 1 + 1).stPoint.ptY = enOofstY
                Else
                    L = 0
                    ' Only the first two values from LineIntSecL are used, as the corner's X and
                    ' Y.
                    For Each V In Hairetsu.MyCal.LineIntSecL(stOofstX,
                                                             stOofstY,
                                                             enOofstX,
                                                             enOofstY,
                                                             stOfF2X,
                                                             stOfF2Y,
                                                             enOfF2X,
                                                             enOfF2Y)
                        OfSin2(L) = V
                        L = L + 1
                    Next

                    OfsLine3(J - 1).enPoint.ptX = OfSin2(0)
                    OfsLine3(J - 1).enPoint.ptY = OfSin2(1)
                    OfsLine3(J - 1 + 1).stPoint.ptX = OfSin2(0)
                    OfsLine3(J - 1 + 1).stPoint.ptY = OfSin2(1)

                End If
                OfsLine4(J - 1).stPoint.ptX = stInPtX
                OfsLine4(J - 1).stPoint.ptY = stInPtY
                OfsLine4(J - 1).enPoint.ptX = enInPtX
                OfsLine4(J - 1).enPoint.ptY = enInPtY

            ElseIf J = J2Max Then

                stOfF1X = Hairetsu.iLine(0).stPoint.ptX
                stOfF1Y = Hairetsu.iLine(0).stPoint.ptY
                enOfF1X = Hairetsu.iLine(0).enPoint.ptX
                enOfF1Y = Hairetsu.iLine(0).enPoint.ptY
                L = 0
                ReDim OfSin(3)
                For Each V In Hairetsu.MyCal.VecParaMoveRight(stOfF1X,
                                                          stOfF1Y,
                                                          enOfF1X,
                                                          enOfF1Y,
                                                          OofstDst)
                    OfSin(L) = V
                    L = L + 1
                Next
                stOfF2X = OfSin(0)
                stOfF2Y = OfSin(1)
                enOfF2X = OfSin(2)
                enOfF2Y = OfSin(3)


                If Math.Abs(enOofstX - stOfF2X) < 0.001 _
                And Math.Abs(enOofstY - stOfF2Y) < 0.001 Then

                    OfsLine3(J - 1).enPoint.ptX = enOofstX
                    OfsLine3(J - 1).enPoint.ptY = enOofstY
                    OfsLine3(0).stPoint.ptX = enOofstX
                    OfsLine3(0).stPoint.ptY = enOofstY
                Else
                    L = 0
                    For Each V In Hairetsu.MyCal.LineIntSecL(stOofstX,
                                                             stOofstY,
                                                             enOofstX,
                                                             enOofstY,
                                                             stOfF2X,
                                                             stOfF2Y,
                                                             enOfF2X,
                                                             enOfF2Y)
                        OfSin2(L) = V
                        L = L + 1
                    Next

                    OfsLine3(J - 1).enPoint.ptX = OfSin2(0)
                    OfsLine3(J - 1).enPoint.ptY = OfSin2(1)
                    OfsLine3(0).stPoint.ptX = OfSin2(0)
                    OfsLine3(0).stPoint.ptY = OfSin2(1)

                End If
                OfsLine4(J - 1).stPoint.ptX = stInPtX
                OfsLine4(J - 1).stPoint.ptY = stInPtY
                OfsLine4(J - 1).enPoint.ptX = enInPtX
                OfsLine4(J - 1).enPoint.ptY = enInPtY

            End If
        Next J

        'OfsLine4に記録しないものは空データのOfstLineが入る恐れがある    
        'そのデータを削除する
        CntOfs = 0
        ' Blanks are counted by a start of exactly (0, 0), and the array is cut by that count;
        ' this works because the unfilled slots are all at the tail. Example: four lines give
        ' OfsMax 7 with four blanks, so the cut leaves upper bound 3. A result of zero or less
        ' keeps one entry.
        Dim OfsMax As Integer
        OfsMax = UBound(OfsLine3)
        For I = 0 To OfsMax
            If OfsLine3(I).stPoint.ptX = 0 And OfsLine3(I).stPoint.ptY = 0 Then
                CntOfs = CntOfs + 1
            End If
        Next
        If OfsMax - CntOfs > 0 Then
            ReDim Preserve OfsLine3(OfsMax - CntOfs)
        Else
            ReDim Preserve OfsLine3(0)
        End If

        'OfsLine3の各辺が接していないことの有無
        OfsMax = UBound(OfsLine3)
        ' Each shifted segment is compared with its source line in OfsLine4 at the same index,
        ' through the amtX and amtY of VectorToUnitC(AxisToVectorC(...)). If either component
        ' differs by 0.01 or more, the shifted segment is set to all zeros and removed by the
        ' steps below. The indexes still match here because only tail slots have been cut so far.
        For J = 1 To OfsMax + 1
            stCptX = OfsLine4(J - 1).stPoint.ptX
            stCptY = OfsLine4(J - 1).stPoint.ptY
            enCptX = OfsLine4(J - 1).enPoint.ptX
            enCptY = OfsLine4(J - 1).enPoint.ptY
            stCfcX = OfsLine3(J - 1).stPoint.ptX
            stCfcY = OfsLine3(J - 1).stPoint.ptY
            enCfcX = OfsLine3(J - 1).enPoint.ptX
            enCfcY = OfsLine3(J - 1).enPoint.ptY

            If Math.Abs(Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(stCptX, stCptY, enCptX, enCptY)).amtX -
                        Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(stCfcX, stCfcY, enCfcX, enCfcY)).amtX) < 0.01 _
            And Math.Abs(Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(stCptX, stCptY, enCptX, enCptY)).amtY -
                         Hairetsu.MyCal.VectorToUnitC(Hairetsu.MyCal.AxisToVectorC(stCfcX, stCfcY, enCfcX, enCfcY)).amtY) < 0.01 Then
            Else
                OfsLine3(J - 1).stPoint.ptX = 0
                OfsLine3(J - 1).stPoint.ptY = 0
                OfsLine3(J - 1).enPoint.ptX = 0
                OfsLine3(J - 1).enPoint.ptY = 0
            End If
        Next

        'OfsLineの間の無である( x = time, y = time)点を埋める
        Dim KkMax As Integer
        ' Bubbles blank slots to the tail. Each pass moves the slot after a blank one forward by
        ' one, over OfsMax - 1 passes. Example: A, 0, 0, B becomes A, B, 0, 0. Only the start
        ' point is checked to detect a blank.
        OfsMax = UBound(OfsLine3)
        For K = 1 To OfsMax - 1
            KkMax = OfsMax - 1
            For J = 0 To KkMax
                If OfsLine3(J).stPoint.ptX = 0 And OfsLine3(J).stPoint.ptY = 0 Then     '無の発見
                    OfsLine3(J).stPoint.ptX = OfsLine3(J + 1).stPoint.ptX '後郡を前郡に移し
                    OfsLine3(J).stPoint.ptY = OfsLine3(J + 1).stPoint.ptY '後郡を前郡に移し
                    OfsLine3(J).enPoint.ptX = OfsLine3(J + 1).enPoint.ptX '後郡を前郡に移し
                    OfsLine3(J).enPoint.ptY = OfsLine3(J + 1).enPoint.ptY '後郡を前郡に移し

                    OfsLine3(J + 1).stPoint.ptX = 0  '後郡を空に
                    OfsLine3(J + 1).stPoint.ptY = 0 '後郡を空に
                    OfsLine3(J + 1).enPoint.ptX = 0 '後郡を空に
                    OfsLine3(J + 1).enPoint.ptY = 0 '後郡を空に

                End If
            Next
        Next

        'OfsLine3で最後に無になった点を削除する
        CntOfs = 0
        ' Same trim as before, now that the blanks made by the comparison have been moved to the
        ' tail. Example: five segments with one blank give OfsMax 4 and CntOfs 1, so the new upper
        ' bound is 3.
        OfsMax = UBound(OfsLine3)
        For I = 0 To OfsMax
            If OfsLine3(I).stPoint.ptX = 0 And OfsLine3(I).stPoint.ptY = 0 Then
                CntOfs = CntOfs + 1
            End If
        Next
        If OfsMax - CntOfs > 0 Then
            ReDim Preserve OfsLine3(OfsMax - CntOfs)
        Else
            ReDim Preserve OfsLine3(0)
        End If

        '角を埋める
        OfsMax = UBound(OfsLine3)
        ' OfsLine5 is built corner by corner. Iteration J sets the start of entry J and the end of
        ' the previous entry (the last entry when J = 0), so every entry has both ends by the end
        ' of the loop. There are four cases. The ends may already meet within 1e-6.
        ' JdgLineExtendEnd may hold in either direction, and LineIntSec's crossing becomes the
        ' shared corner. Otherwise both original ends are kept and a gap remains.
        ReDim OfsLine5(OfsMax)
        For J = 0 To OfsMax
            stOofstX = OfsLine3(J).stPoint.ptX
            stOofstY = OfsLine3(J).stPoint.ptY
            enOofstX = OfsLine3(J).enPoint.ptX
            enOofstY = OfsLine3(J).enPoint.ptY
            If J > 0 Then
                stOfF1X = OfsLine3(J - 1).stPoint.ptX
                stOfF1Y = OfsLine3(J - 1).stPoint.ptY
                enOfF1X = OfsLine3(J - 1).enPoint.ptX
                enOfF1Y = OfsLine3(J - 1).enPoint.ptY

                ' flgOfs is used here only as the write index into OfSin2, reset to 0 before each
                ' corner.
                flgOfs = 0
                If Math.Abs(stOofstX - enOfF1X) < 0.000001 And Math.Abs(stOofstY - enOfF1Y) < 0.000001 Then
                    OfsLine5(J - 1).enPoint.ptX = stOofstX
                    OfsLine5(J - 1).enPoint.ptY = stOofstY
                    OfsLine5(J).stPoint.ptX = stOofstX
                    OfsLine5(J).stPoint.ptY = stOofstY

                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y) = True Then
                    For Each V In Hairetsu.MyCal.LineIntSec(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y)
                        OfSin2(flgOfs) = V
                        flgOfs = flgOfs + 1
                    Next

                    OfsLine5(J - 1).enPoint.ptX = OfSin2(0)
                    OfsLine5(J - 1).enPoint.ptY = OfSin2(1)
                    OfsLine5(J).stPoint.ptX = OfSin2(0)
                    OfsLine5(J).stPoint.ptY = OfSin2(1)

                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(stOfF1X, stOfF1Y, enOfF1X, enOfF1Y, enOofstX, enOofstY, stOofstX, stOofstY) = True Then
                    For Each V In Hairetsu.MyCal.LineIntSec(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y)
                        OfSin2(flgOfs) = V
                        flgOfs = flgOfs + 1
                    Next

                    OfsLine5(J - 1).enPoint.ptX = OfSin2(0)
                    OfsLine5(J - 1).enPoint.ptY = OfSin2(1)
                    OfsLine5(J).stPoint.ptX = OfSin2(0)
                    OfsLine5(J).stPoint.ptY = OfSin2(1)

                Else
                    ' No crossing is used: the previous segment keeps its own end and the current
                    ' one keeps its own start.
                    OfsLine5(J - 1).enPoint.ptX = enOfF1X
                    OfsLine5(J - 1).enPoint.ptY = enOfF1Y
                    OfsLine5(J).stPoint.ptX = stOofstX
                    OfsLine5(J).stPoint.ptY = stOofstY

                End If

            ElseIf J = 0 Then
                ' J = 0 pairs the first segment with the last, which closes the loop. With a
                ' single segment (OfsMax = 0) it is paired with itself.
                stOfF1X = OfsLine3(OfsMax).stPoint.ptX
                stOfF1Y = OfsLine3(OfsMax).stPoint.ptY
                enOfF1X = OfsLine3(OfsMax).enPoint.ptX
                enOfF1Y = OfsLine3(OfsMax).enPoint.ptY

                flgOfs = 0
                If Math.Abs(stOofstX - enOfF1X) < 0.000001 And Math.Abs(stOofstY - enOfF1Y) < 0.000001 Then
                    OfsLine5(OfsMax).enPoint.ptX = stOofstX
                    OfsLine5(OfsMax).enPoint.ptY = stOofstY
                    OfsLine5(J).stPoint.ptX = stOofstX
                    OfsLine5(J).stPoint.ptY = stOofstY

                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y) = True Then
                    For Each V In Hairetsu.MyCal.LineIntSec(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y)
                        OfSin2(flgOfs) = V
                        flgOfs = flgOfs + 1
                    Next

                    OfsLine5(J).stPoint.ptX = OfSin2(0)
                    OfsLine5(J).stPoint.ptY = OfSin2(1)
                    OfsLine5(OfsMax).enPoint.ptX = OfSin2(0)
                    OfsLine5(OfsMax).enPoint.ptY = OfSin2(1)

                ElseIf Hairetsu.MyCal.JdgLineExtendEnd(stOfF1X, stOfF1Y, enOfF1X, enOfF1Y, enOofstX, enOofstY, stOofstX, stOofstY) = True Then
                    For Each V In Hairetsu.MyCal.LineIntSec(stOofstX, stOofstY, enOofstX, enOofstY, stOfF1X, stOfF1Y, enOfF1X, enOfF1Y)
                        OfSin2(flgOfs) = V
                        flgOfs = flgOfs + 1
                    Next

                    OfsLine5(J).stPoint.ptX = OfSin2(0)
                    OfsLine5(J).stPoint.ptY = OfSin2(1)
                    OfsLine5(OfsMax).enPoint.ptX = OfSin2(0)
                    OfsLine5(OfsMax).enPoint.ptY = OfSin2(1)

                Else
                    OfsLine5(OfsMax).enPoint.ptX = enOfF1X
                    OfsLine5(OfsMax).enPoint.ptY = enOfF1Y
                    OfsLine5(J).stPoint.ptX = stOofstX
                    OfsLine5(J).stPoint.ptY = stOofstY

                End If
            End If
        Next


        Dim LineSakujo3 As Integer
        OfsMax = UBound(OfsLine5)
        LineSakujo3 = 0
        ReDim OfsLine4(OfsMax)
        L = 0
        For J = 0 To OfsMax
            stOofstX = OfsLine5(J).stPoint.ptX
            stOofstY = OfsLine5(J).stPoint.ptY
            enOofstX = OfsLine5(J).enPoint.ptX
            enOofstY = OfsLine5(J).enPoint.ptY
            If stOofstX = 0 And stOofstY = 0 And enOofstX = 0 And enOofstY = 0 Then
            Else
                flgOfs = 0
                For I = 0 To OfsMax
                    stInPtX = OfsLine5(I).stPoint.ptX
                    stInPtY = OfsLine5(I).stPoint.ptY
                    enInPtX = OfsLine5(I).enPoint.ptX
                    enInPtY = OfsLine5(I).enPoint.ptY
                    If (stInPtX = 0 And stInPtY = 0 And enInPtX = 0 And enInPtY = 0) Then
                    ElseIf J <> I And Hairetsu.MyCal.JdgLineIncruding(stOofstX, stOofstY, enOofstX, enOofstY, stInPtX, stInPtY, enInPtX, enInPtY) Then

                        If Hairetsu.MyCal.JdgLineSegPoint(enOofstX,
                                                    enOofstY,
                                                    stInPtX,
                                                    stInPtY,
                                                    enInPtX,
                                                    enInPtY) = True _
                        And Hairetsu.MyCal.JdgLineSegPoint(stInPtX,
                                                    stInPtY,
                                                    stOofstX,
                                                    stOofstY,
                                                    enOofstX,
                                                    enOofstY) = True Then
                            flgOfs = 1
                            OfsLine4(L).stPoint.ptX = stOofstX
                            OfsLine4(L).stPoint.ptY = stOofstY
                            OfsLine4(L).enPoint.ptX = enInPtX
                            OfsLine4(L).enPoint.ptY = enInPtY
                            L = L + 1

                            OfsLine5(I).stPoint.ptX = 0
                            OfsLine5(I).stPoint.ptY = 0
                            OfsLine5(I).enPoint.ptX = 0
                            OfsLine5(I).enPoint.ptY = 0

                        ElseIf Hairetsu.MyCal.JdgLineSegPoint(stOofstX,
                                                    stOofstY,
                                                    stInPtX,
                                                    stInPtY,
                                                    enInPtX,
                                                    enInPtY) = True _
                        And Hairetsu.MyCal.JdgLineSegPoint(enInPtX,
                                                    enInPtY,
                                                    stOofstX,
                                                    stOofstY,
                                                    enOofstX,
                                                    enOofstY) = True Then
                            flgOfs = 1
                            OfsLine4(L).stPoint.ptX = stInPtX
                            OfsLine4(L).stPoint.ptY = stInPtY
                            OfsLine4(L).enPoint.ptX = enOofstX
                            OfsLine4(L).enPoint.ptY = enOofstY
                            L = L + 1

                            OfsLine5(I).stPoint.ptX = 0
                            OfsLine5(I).stPoint.ptY = 0
                            OfsLine5(I).enPoint.ptX = 0
                            OfsLine5(I).enPoint.ptY = 0
                        Else
                            ' A pair that passes JdgLineIncruding but fits neither endpoint
                            ' pattern only sets LineSakujo3. Neither line is changed because of
                            ' it.
                            LineSakujo3 = 1
                        End If
                    End If
                Next
                If flgOfs = 0 Then
                    OfsLine4(L).stPoint.ptX = stOofstX
                    OfsLine4(L).stPoint.ptY = stOofstY
                    OfsLine4(L).enPoint.ptX = enOofstX
                    OfsLine4(L).enPoint.ptY = enOofstY
                    L = L + 1
                End If
            End If
        Next
        ' The warning says the drawing may be wrong when the setback is deep and that changing the
        ' start point may help. It is shown once, however many pairs set the flag, and processing
        ' continues.
        If LineSakujo3 = 1 Then
            MessageBox.Show("後退が深くなると適切に描画できない場合があります。" + vbCrLf +
         "開始点を変えることで改善する場合があります。", "通知", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Dim LineCnt As Integer
        LineCnt = 1
        Dim SansyaSUM As Double
        SansyaSUM = 0
        ' The best area starts at 0. A closed loop replaces the best only when its area is larger
        ' by more than 1e-5.
        OffSqr = 0
        ReDim OfSin(3)
        ' OfsMax covers all of OfsLine4, including any (0,0) tail slots left by merges; these act
        ' as blanks when the lines are traced. lnLstSum gets one row per possible loop and
        ' 2·OfsMax columns, the same as OffsetLine2's length.
        OfsMax = UBound(OfsLine4)
        ReDim OffsetLine(OfsMax)
        ReDim SqareSum(OfsMax)
        ReDim lnLstSum(OfsMax, OfsMax * 2 - 1)
        ' Each pass traces from a different start. OffsetLine is OfsLine4 rotated so that entry
        ' LineCnt − 1 comes first. Example with OfsMax 3 and LineCnt 2: J = 0..2 read entries
        ' 1..3, and J = 3 takes the else index 3 − 3 + 2 − 2 = 0. Starts 0 through OfsMax − 1 are
        ' tried.
        For LineCnt = 1 To OfsMax
            Dim OfsLineK() As Hairetsu.Line
            ' Arrays are reference types, so OfsLineK is the same array as OfsLine4 rather than a
            ' copy. It is only read.
            OfsLineK = OfsLine4
            K2Max = LineCnt
            For J = 0 To OfsMax
                If J + K2Max - 1 < OfsMax + 1 Then
                    OffsetLine(J).stPoint.ptX = OfsLineK(J + K2Max - 1).stPoint.ptX
                    OffsetLine(J).stPoint.ptY = OfsLineK(J + K2Max - 1).stPoint.ptY
                    OffsetLine(J).enPoint.ptX = OfsLineK(J + K2Max - 1).enPoint.ptX
                    OffsetLine(J).enPoint.ptY = OfsLineK(J + K2Max - 1).enPoint.ptY

                Else
                    OffsetLine(J).stPoint.ptX = OfsLineK(J - OfsMax + K2Max - 2).stPoint.ptX
                    OffsetLine(J).stPoint.ptY = OfsLineK(J - OfsMax + K2Max - 2).stPoint.ptY
                    OffsetLine(J).enPoint.ptX = OfsLineK(J - OfsMax + K2Max - 2).enPoint.ptX
                    OffsetLine(J).enPoint.ptY = OfsLineK(J - OfsMax + K2Max - 2).enPoint.ptY

                End If
            Next

            ' Trace state for one start. FindPat ends the walk when a loop closes. J numbers the
            ' steps and the OffsetLine2 slot each step writes. J3 is the 1-based OffsetLine index
            ' of the line last turned onto. cnt3 stays 1, so the first step always uses
            ' OffsetLine(0). OffsetLine2 and SiteziTen are new arrays for each start.
            Dim FindPat As Integer
            FindPat = 0
            J3 = 1
            J = 1
            cnt3 = 1
            Dim flgJikan As Integer
            flgJikan = 0
            Dim OffsetLine2() As Hairetsu.Line
            ReDim OffsetLine2(OfsMax * 2 - 1)
            Dim SiteziTen(OfsMax) As Hairetsu.Point

            ' At most 2·OfsMax − 1 steps. Each step follows the current line to its best crossing
            ' with another line and turns onto that line. When OffsetLine(0) has start X 0, every
            ' step does nothing and the loop simply runs out.
            Do While Not (J > OfsMax * 2 - 1 Or FindPat > 0)
                LengthMin = 10000000
                L = 0

                If OffsetLine(0).stPoint.ptX = 0 Then

                Else
                    ' The first step uses the first rotated line whole. Later steps use
                    ' SiteziLine, which runs from the last crossing toward the chosen end of the
                    ' line turned onto.
                    If J = 1 Then
                        stInPtX = OffsetLine(cnt3 - 1).stPoint.ptX
                        stInPtY = OffsetLine(cnt3 - 1).stPoint.ptY
                        enInPtX = OffsetLine(cnt3 - 1).enPoint.ptX
                        enInPtY = OffsetLine(cnt3 - 1).enPoint.ptY

                    Else
                        stInPtX = SiteziLine.stPoint.ptX
                        stInPtY = SiteziLine.stPoint.ptY
                        enInPtX = SiteziLine.enPoint.ptX
                        enInPtY = SiteziLine.enPoint.ptY

                    End If

                    ' Every non-blank line other than the current one is a candidate. Lines whose
                    ' ends both test onto the current line are passed over, as are lines onto
                    ' which both ends of the current line test. Of the rest, only those that
                    ' JdgLineIntSec2 accepts give a crossing in OfSin.
                    For I = 1 To OfsMax + 1
                        If Not (OffsetLine(I - 1).stPoint.ptX = 0) Then
                            stOofstX = OffsetLine(I - 1).stPoint.ptX
                            stOofstY = OffsetLine(I - 1).stPoint.ptY
                            enOofstX = OffsetLine(I - 1).enPoint.ptX
                            enOofstY = OffsetLine(I - 1).enPoint.ptY

                            If Not (Math.Abs(stInPtX - stOofstX) < 0.00001 _
                    And Math.Abs(stInPtY - stOofstY) < 0.00001 _
                    And Math.Abs(enInPtX - enOofstX) < 0.00001 _
                    And Math.Abs(enInPtY - enOofstY) < 0.00001) Then

                                If Hairetsu.MyCal.JdgLineSegPoint(stOofstX,
                                                stOofstY,
                                                stInPtX,
                                                stInPtY,
                                                enInPtX,
                                                enInPtY) = True _
                                And Hairetsu.MyCal.JdgLineSegPoint(enOofstX,
                                                enOofstY,
                                                stInPtX,
                                                stInPtY,
                                                enInPtX,
                                                enInPtY) = True Then
                                ElseIf Hairetsu.MyCal.JdgLineSegPoint(stInPtX,
                                                stInPtY,
                                                stOofstX,
                                                stOofstY,
                                                enOofstX,
                                                enOofstY) = True _
                                And Hairetsu.MyCal.JdgLineSegPoint(enInPtX,
                                                enInPtY,
                                                stOofstX,
                                                stOofstY,
                                                enOofstX,
                                                enOofstY) = True Then
                                ElseIf Hairetsu.MyCal.JdgLineIntSec2(stInPtX,
                                                stInPtY,
                                                enInPtX,
                                                enInPtY,
                                                stOofstX,
                                                stOofstY,
                                                enOofstX,
                                                enOofstY) = True Then

                                    'find closs point
                                    K = 0
                                    'exept same end point
                                    If Math.Abs(enInPtX - stOofstX) < 0.00001 _
                                    And Math.Abs(enInPtY - stOofstY) < 0.00001 Then
                                        ' When the current line ends exactly where the candidate
                                        ' starts or ends, that shared end is the crossing. This
                                        ' does not apply if JdgLineSegPoint puts the current start
                                        ' on the candidate; then no new crossing is written.
                                        If Hairetsu.MyCal.JdgLineSegPoint(stInPtX,
                                                                            stInPtY,
                                                                            stOofstX,
                                                                            stOofstY,
                                                                            enOofstX,
                                                                            enOofstY) = False Then
                                            OfSin(0) = enInPtX
                                            OfSin(1) = enInPtY
                                        End If
                                        'exept same end point
                                    ElseIf Math.Abs(enInPtX - enOofstX) < 0.00001 _
                                    And Math.Abs(enInPtY - enOofstY) < 0.00001 Then
                                        If Hairetsu.MyCal.JdgLineSegPoint(stInPtX,
                                                                            stInPtY,
                                                                            stOofstX,
                                                                            stOofstY,
                                                                            enOofstX,
                                                                            enOofstY) = False Then
                                            OfSin(0) = enInPtX
                                            OfSin(1) = enInPtY
                                        End If
                                    Else
                                        K = 0

                                        ' In every other case, the first two values from
                                        ' LineIntSec are the crossing.
                                        For Each V In Hairetsu.MyCal.LineIntSec(stInPtX,
                                                                        stInPtY,
                                                                        enInPtX,
                                                                        enInPtY,
                                                                        stOofstX,
                                                                        stOofstY,
                                                                        enOofstX,
                                                                        enOofstY)
                                            OfSin(K) = V
                                            K = K + 1
                                        Next
                                    End If
                                    'JIKAN TURE MOKUTEKI TEN YORI CHIKAI OFS LINE

                                    If Math.Abs(OfSin(0) - stInPtX) < 0.00001 _
                                    And Math.Abs(OfSin(1) - stInPtY) < 0.00001 Then

                                        LengthMin2 = LengthMin + 10
                                    ElseIf Math.Abs(OfSin(0) - enInPtX) < 0.00001 _
                                    And Math.Abs(OfSin(1) - enInPtY) < 0.00001 _
                                    And Math.Abs(stOofstX - enInPtX) < 0.00001 _
                                    And Math.Abs(stOofstY - enInPtY) < 0.00001 Then

                                        LengthMin2 = Math.Sqrt((OfSin(0) - stInPtX) ^ 2 + (OfSin(1) - stInPtY) ^ 2) + 10
                                    ElseIf Math.Abs(OfSin(0) - stOofstX) < 0.00001 _
                                    And Math.Abs(OfSin(1) - stOofstY) < 0.00001 _
                                    And Hairetsu.MyCal.SegAngle(stInPtX, stInPtY, enInPtX, enInPtY, stOofstX, stOofstY, enOofstX, enOofstY) > PI Then
                                        LengthMin2 = LengthMin + 10
                                    ElseIf Math.Abs(OfSin(0) - enOofstX) < 0.00001 _
                                    And Math.Abs(OfSin(1) - enOofstY) < 0.00001 _
                                    Then
                                        LengthMin2 = LengthMin + 10
                                    Else
                                        LengthMin2 = Math.Sqrt((OfSin(0) - stInPtX) ^ 2 + (OfSin(1) - stInPtY) ^ 2)

                                    End If

                                    ' Keeps the lowest score, and L = 1 records that some crossing
                                    ' won this step. LengthMin restarts at 10000000 each step, so
                                    ' any real distance below that can win.
                                    If LengthMin2 < LengthMin Then
                                        J3 = I
                                        LengthMin = LengthMin2
                                        stOfsX = OfSin(0)
                                        stOfsY = OfSin(1)
                                        L = 1
                                    End If
                                End If
                            End If
                        End If

                    Next


                    ' Writes the distance travelled, from the current start to the chosen
                    ' crossing, as step J's edge. A piece of zero length (within 1e-5) is not
                    ' written and leaves that slot blank.
                    If L = 1 Then
                        If Math.Abs(stInPtX - stOfsX) > 0.00001 Or Math.Abs(stInPtY - stOfsY) > 0.00001 Then
                            OffsetLine2(J - 1).stPoint.ptX = stInPtX
                            OffsetLine2(J - 1).stPoint.ptY = stInPtY
                            OffsetLine2(J - 1).enPoint.ptX = stOfsX
                            OffsetLine2(J - 1).enPoint.ptY = stOfsY
                        End If

                        ' The next current line starts at the crossing. If the crossing is the end
                        ' of line J3, the walk heads to its start, and the reverse if it is the
                        ' start. Otherwise line J3's end is taken when SegAngL1 (measured to its
                        ' start) exceeds SegAngL2 (measured to its end), and its start otherwise.
                        ' When either JdgLineSegPoint test below holds, the end is left as it was.
                        SiteziLine.stPoint.ptX = stOfsX
                        SiteziLine.stPoint.ptY = stOfsY

                        SegAngL1 = Hairetsu.MyCal.SegAngle(stInPtX, stInPtY, enInPtX, enInPtY, stOfsX, stOfsY, OffsetLine(J3 - 1).stPoint.ptX, OffsetLine(J3 - 1).stPoint.ptY)
                        SegAngL2 = Hairetsu.MyCal.SegAngle(stInPtX, stInPtY, enInPtX, enInPtY, stOfsX, stOfsY, OffsetLine(J3 - 1).enPoint.ptX, OffsetLine(J3 - 1).enPoint.ptY)

                        If Not (Hairetsu.MyCal.JdgLineSegPoint(OffsetLine(J3 - 1).enPoint.ptX _
                        , OffsetLine(J3 - 1).enPoint.ptY, stInPtX, stInPtY, enInPtX, enInPtY) = True _
                        OrElse Hairetsu.MyCal.JdgLineSegPoint(stInPtX, stInPtY, stOfsX, stOfsY, OffsetLine(J3 - 1).enPoint.ptX, OffsetLine(J3 - 1).enPoint.ptY) = True) Then

                            If Math.Abs(stOfsX - OffsetLine(J3 - 1).enPoint.ptX) < 0.00001 _
                            And Math.Abs(stOfsY - OffsetLine(J3 - 1).enPoint.ptY) < 0.00001 Then
                                SiteziLine.enPoint.ptX = OffsetLine(J3 - 1).stPoint.ptX
                                SiteziLine.enPoint.ptY = OffsetLine(J3 - 1).stPoint.ptY

                            ElseIf Math.Abs(stOfsX - OffsetLine(J3 - 1).stPoint.ptX) < 0.00001 _
                            And Math.Abs(stOfsY - OffsetLine(J3 - 1).stPoint.ptY) < 0.00001 Then
                                SiteziLine.enPoint.ptX = OffsetLine(J3 - 1).enPoint.ptX
                                SiteziLine.enPoint.ptY = OffsetLine(J3 - 1).enPoint.ptY
                            Else
                                If SegAngL1 > SegAngL2 Then
                                    SiteziLine.enPoint.ptX = OffsetLine(J3 - 1).enPoint.ptX
                                    SiteziLine.enPoint.ptY = OffsetLine(J3 - 1).enPoint.ptY
                                Else
                                    SiteziLine.enPoint.ptX = OffsetLine(J3 - 1).stPoint.ptX
                                    SiteziLine.enPoint.ptY = OffsetLine(J3 - 1).stPoint.ptY
                                End If

                                ' A crossing that equals any non-blank SiteziTen entry sets
                                ' flgJikan, and that stops a closed path from being accepted
                                ' below.
                                For K = 0 To UBound(SiteziTen)
                                    If Not (SiteziTen(K).ptX = 0 And SiteziTen(K).ptY = 0) Then
                                        If Math.Abs(SiteziTen(K).ptX - stOfsX) < 0.0001 _
                                        And Math.Abs(SiteziTen(K).ptY - stOfsY) < 0.0001 Then
                                            flgJikan = 1

                                        Else
                                            SiteziTen(cnt3).ptX = stOfsX
                                            SiteziTen(cnt3).ptY = stOfsY
                                        End If
                                    End If
                                Next
                            End If

                        End If
                        ' A path closes when OffsetLine2(0) has a non-zero start X and the edge
                        ' just written ends at that start, within 1e-4. Only then, and only while
                        ' flgJikan is 0, does the Else branch run. It stops the walk, cuts
                        ' OffsetLine2 to the J edges written, and measures the loop.
                        If Not (Not (OffsetLine2(0).stPoint.ptX = 0) _
                    And Math.Abs(OffsetLine2(0).stPoint.ptX - OffsetLine2(J - 1).enPoint.ptX) < 0.0001 _
                    And Math.Abs(OffsetLine2(0).stPoint.ptY - OffsetLine2(J - 1).enPoint.ptY) < 0.0001) _
                    Or flgJikan = 1 Then

                        Else
                            'OFSlineが一周した折り返しの場合スキップして中断
                            FindPat = 1
                            ReDim Preserve OffsetLine2(J - 1)

                            '面積取得
                            OfsSqure2 = Math.Abs(ChckWork.AreaCal(OffsetLine2) / 1000000)
                            ' Each distinct closed loop is kept once: the first always, and later
                            ' ones only when no earlier area is within 1e-4. GuTime advances even
                            ' for a duplicate, so that slot keeps 0 in SqareSum and an unfilled
                            ' row in lnLstSum. GuTime is never reset between starts.
                            If GuTime = 0 Then
                                SqareSum(0) = OfsSqure2
                                For K = 0 To J - 1
                                    lnLstSum(GuTime, K).stPoint.ptX = OffsetLine2(K).stPoint.ptX
                                    lnLstSum(GuTime, K).stPoint.ptY = OffsetLine2(K).stPoint.ptY
                                    lnLstSum(GuTime, K).enPoint.ptX = OffsetLine2(K).enPoint.ptX
                                    lnLstSum(GuTime, K).enPoint.ptY = OffsetLine2(K).enPoint.ptY
                                Next
                            Else
                                flgAI = 0
                                For K = 0 To GuTime - 1
                                    If Math.Abs(SqareSum(K) - OfsSqure2) < 0.0001 Then
                                        flgAI = 1
                                    End If
                                Next
                                If flgAI = 0 Then
                                    SqareSum(GuTime) = OfsSqure2
                                    For K = 0 To J - 1
                                        lnLstSum(GuTime, K).stPoint.ptX = OffsetLine2(K).stPoint.ptX
                                        lnLstSum(GuTime, K).stPoint.ptY = OffsetLine2(K).stPoint.ptY
                                        lnLstSum(GuTime, K).enPoint.ptX = OffsetLine2(K).enPoint.ptX
                                        lnLstSum(GuTime, K).enPoint.ptY = OffsetLine2(K).enPoint.ptY
                                    Next
                                End If

                            End If
                            GuTime = GuTime + 1

                            ' The largest area wins, and on a tie the first one found is kept.
                            ' lnLst takes the array reference of OffsetLine2, which is a new array
                            ' for each start.
                            If OfsSqure2 > SansyaSUM + 0.00001 Then
                                SansyaSUM = OfsSqure2
                                lnLst = OffsetLine2
                                OffSqr = SansyaSUM
                            End If
                        End If
                    End If
                End If

                J = J + 1
            Loop
        Next
        ' Trims SqareSum to the GuTime slots used. With no closed loop, GuTime is 0 and the bound
        ' −1 gives an empty array.
        ReDim Preserve SqareSum(GuTime - 1)
    End Sub

    Public Sub SolidMake()
        Dim I, J, K, EnPtI, EnPtO, EnPtI2, EnPtO2, Cnt As Integer
        Dim InPtX, InPtY, OutPtX, OutPtY As Double
        Dim AxisAX, AxisAY, AxisBX, AxisBY As Double
        Dim JgsizIn1, JgsizIn2, JgsizOt1 As Integer
        Dim lnAxis As Hairetsu.Line, lnAxis2 As Hairetsu.Line
        Dim SltList As New List(Of Integer)
        Dim J1Max, J2Max As Integer

        ' Cnt counts accepted segments. SltList holds outer indices already used, so the second
        ' segment cannot end at the same outer vertex.
        Cnt = 0
        J1Max = UBound(stPolylineIn)
        J2Max = UBound(stPolylineOt)
        SltList.Clear()

        For I = 0 To J1Max
            ' Stops once two segments are found. Acceptance leaves the J loop, so each inner
            ' vertex gives at most one segment, and when both exist EnPtI2 > EnPtI.
            If Cnt > 1 Then
                Exit For
            End If
            InPtX = stPolylineIn(I).ptX
            InPtY = stPolylineIn(I).ptY
            For J = 0 To J2Max
                'jgs clear
                If SltList.Contains(J) Then
                Else
                    OutPtX = stPolylineOt(J).ptX
                    OutPtY = stPolylineOt(J).ptY

                    ' The inner polyline is treated as closed: edge K joins vertex K to K + 1, and
                    ' the last edge joins back to vertex 0. A JdgLineIntSec crossing or a
                    ' JdgLineIncruding hit rejects the candidate. So does an inner vertex that
                    ' JdgLineSegPointN puts on it, except the candidate's own start vertex, which
                    ' is matched within 1e-4.
                    JgsizIn1 = 0
                    For K = 0 To J1Max
                        If K <> J1Max Then
                            AxisAX = stPolylineIn(K).ptX
                            AxisAY = stPolylineIn(K).ptY
                            AxisBX = stPolylineIn(K + 1).ptX
                            AxisBY = stPolylineIn(K + 1).ptY
                        Else
                            AxisAX = stPolylineIn(J1Max).ptX
                            AxisAY = stPolylineIn(J1Max).ptY
                            AxisBX = stPolylineIn(0).ptX
                            AxisBY = stPolylineIn(0).ptY
                        End If

                        If MyCal.JdgLineIntSec(InPtX,
                                           InPtY,
                                           OutPtX,
                                           OutPtY,
                                           AxisAX,
                                           AxisAY,
                                           AxisBX,
                                           AxisBY) = True Then
                            JgsizIn1 = 1
                        End If

                        'axis include
                        If MyCal.JdgLineIncruding(InPtX,
                                           InPtY,
                                           OutPtX,
                                           OutPtY,
                                           AxisAX,
                                           AxisAY,
                                           AxisBX,
                                           AxisBY) = True Then
                            JgsizIn1 = 1
                        End If

                        'Topten fix
                        'exeption last point
                        If Math.Abs(AxisAX - InPtX) < 0.0001 And Math.Abs(AxisAY - InPtY) < 0.0001 Then
                        ElseIf MyCal.JdgLineSegPointN(AxisAX,
                                        AxisAY,
                                        InPtX,
                                        InPtY,
                                        OutPtX,
                                        OutPtY) = True Then
                            JgsizIn1 = 1
                        End If
                    Next

                    ' Outer edges, closed the same way, are checked only with JdgLineIntSec.
                    JgsizOt1 = 0
                    For K = 0 To J2Max
                        If K <> J2Max Then
                            AxisAX = stPolylineOt(K).ptX
                            AxisAY = stPolylineOt(K).ptY
                            AxisBX = stPolylineOt(K + 1).ptX
                            AxisBY = stPolylineOt(K + 1).ptY
                        Else
                            AxisAX = stPolylineOt(J2Max).ptX
                            AxisAY = stPolylineOt(J2Max).ptY
                            AxisBX = stPolylineOt(0).ptX
                            AxisBY = stPolylineOt(0).ptY
                        End If

                        If MyCal.JdgLineIntSec(InPtX,
                                           InPtY,
                                           OutPtX,
                                           OutPtY,
                                           AxisAX,
                                           AxisAY,
                                           AxisBX,
                                           AxisBY) = True Then
                            JgsizOt1 = 1
                        End If
                    Next

                    JgsizIn2 = 0
                    ' The second candidate must also not cross the first accepted segment.
                    If Cnt = 1 Then
                        AxisAX = lnAxis.stPoint.ptX
                        AxisAY = lnAxis.stPoint.ptY
                        AxisBX = lnAxis.enPoint.ptX
                        AxisBY = lnAxis.enPoint.ptY

                        If MyCal.JdgLineIntSec(InPtX,
                                               InPtY,
                                               OutPtX,
                                               OutPtY,
                                               AxisAX,
                                               AxisAY,
                                               AxisBX,
                                               AxisBY) = True Then
                            JgsizIn2 = 1
                        End If
                    End If

                    ' On acceptance, the first segment records EnPtI, EnPtO and lnAxis and
                    ' reserves its outer vertex in SltList. The second records EnPtI2, EnPtO2 and
                    ' lnAxis2.
                    If JgsizIn1 = 0 And JgsizOt1 = 0 And JgsizIn2 = 0 Then
                        Cnt = Cnt + 1
                        If Cnt = 1 Then
                            SltList.Add(J)
                            EnPtI = I
                            EnPtO = J

                            lnAxis.stPoint.ptX = InPtX
                            lnAxis.stPoint.ptY = InPtY
                            lnAxis.enPoint.ptX = OutPtX
                            lnAxis.enPoint.ptY = OutPtY

                            Exit For
                        ElseIf Cnt = 2 Then
                            EnPtI2 = I
                            EnPtO2 = J

                            lnAxis2.stPoint.ptX = InPtX
                            lnAxis2.stPoint.ptY = InPtY
                            lnAxis2.enPoint.ptX = OutPtX
                            lnAxis2.enPoint.ptY = OutPtY
                            Exit For
                        Else
                            Exit For
                        End If
                    End If
                End If

            Next
        Next

        ' Fewer than two segments found is failure. The message does not stop the routine, and
        ' the regions below are built anyway.
        If Cnt < 2 Then

            MessageBox.Show("ソリッドを作成できません。",
                            "エラー",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End If

        ' Both lists are sized to J1Max + J2Max + 100 slots and cut back to the points written.
        ReDim stRange1(J1Max + J2Max + 100)
        ReDim stRange2(J1Max + J2Max + 100)
        Dim CLMN As Integer
        CLMN = 0  'Column count


        ' Slots 0 and 1 hold the first segment, inner end and then outer end. CLMN counts the
        ' points after those two, so each write goes to 2 + CLMN.
        stRange1(0).ptX = lnAxis.stPoint.ptX
        stRange1(0).ptY = lnAxis.stPoint.ptY                       'Create line for solid axis
        stRange1(1).ptX = lnAxis.enPoint.ptX
        stRange1(1).ptY = lnAxis.enPoint.ptY                       'Create line for solid axis

        '1 out offset in
        If EnPtO < EnPtO2 Then
            ' Non-wrapped case: only outer vertices strictly between the two outer ends are added,
            ' in increasing order. For example, EnPtO 1 and EnPtO2 4 add vertices 2 and 3.
            For J = 0 To J2Max  'Outer/Inner Loop
                If J > EnPtO And J < EnPtO2 Then
                    stRange1(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                    stRange1(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        Else
            ' Wrapped case: the outer vertices after EnPtO to the end, then from 0 up to the one
            ' before EnPtO2, which the second axis adds.
            For J = 0 To J2Max  'Outer/Inner Loop
                If J > EnPtO Then
                    stRange1(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                    stRange1(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next

            For J = 0 To EnPtO2 - 1  'Outer/Inner Loop
                stRange1(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                stRange1(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                CLMN = CLMN + 1
            Next
        End If
        ' The second segment is added outer end first, so the path turns back onto the inner
        ' polyline at EnPtI2.
        stRange1(2 + CLMN).ptX = lnAxis2.enPoint.ptX
        stRange1(2 + CLMN).ptY = lnAxis2.enPoint.ptY
        CLMN = CLMN + 1

        stRange1(2 + CLMN).ptX = lnAxis2.stPoint.ptX
        stRange1(2 + CLMN).ptY = lnAxis2.stPoint.ptY
        CLMN = CLMN + 1

        '2 in offset out
        If EnPtI2 > EnPtI Then
            ' Inner vertices are added in decreasing index from EnPtI2 − 1 down to EnPtI + 1, back
            ' toward slot 0. Example: J1Max 5, EnPtI 0 and EnPtI2 3 add vertices 2 and then 1. The
            ' first segment's inner point is not repeated, so the list closes on slot 0.
            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K > EnPtI And K < EnPtI2 Then
                    stRange1(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange1(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        Else
            ' This branch runs only when fewer than two segments were found, leaving EnPtI2 no
            ' greater than EnPtI. Indices below EnPtI2 are added in decreasing order, then indices
            ' above EnPtI, from J1Max down.
            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K < EnPtI2 Then
                    stRange1(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange1(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next

            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K > EnPtI Then
                    stRange1(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange1(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        End If

        ' Cuts stRange1 to its 2 + CLMN points.
        ReDim Preserve stRange1(2 + CLMN - 1)
        '----------------------------------------

        CLMN = 0  'Column count
        ' stRange2 is the region on the other side. It starts on the second segment and walks the
        ' outer vertices forward from EnPtO2 to EnPtO, wrapping past the last index when needed.
        ' It then returns along the first segment and walks the inner vertices backward from EnPtI
        ' − 1 to EnPtI2 + 1 through index 0. Example with J2Max 5, EnPtO 1 and EnPtO2 4: stRange1
        ' takes outer vertices 2 and 3, and stRange2 takes 5 and 0.
        stRange2(0).ptX = lnAxis2.stPoint.ptX
        stRange2(0).ptY = lnAxis2.stPoint.ptY                       'Create line for solid axis
        stRange2(1).ptX = lnAxis2.enPoint.ptX
        stRange2(1).ptY = lnAxis2.enPoint.ptY                       'Create line for solid axis

        '1 out offset in
        If EnPtO2 < EnPtO Then
            For J = 0 To J2Max  'Outer/Inner Loop
                If J > EnPtO2 And J < EnPtO Then
                    stRange2(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                    stRange2(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        Else
            For J = 0 To J2Max  'Outer/Inner Loop
                If J > EnPtO2 Then
                    stRange2(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                    stRange2(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next

            For J = 0 To EnPtO - 1  'Outer/Inner Loop
                stRange2(2 + CLMN).ptX = stPolylineOt(J).ptX    '1.Outer line end to start
                stRange2(2 + CLMN).ptY = stPolylineOt(J).ptY    'Outer/Inner Loop
                CLMN = CLMN + 1
            Next

        End If
        stRange2(2 + CLMN).ptX = lnAxis.enPoint.ptX
        stRange2(2 + CLMN).ptY = lnAxis.enPoint.ptY
        CLMN = CLMN + 1

        stRange2(2 + CLMN).ptX = lnAxis.stPoint.ptX
        stRange2(2 + CLMN).ptY = lnAxis.stPoint.ptY
        CLMN = CLMN + 1

        '2 in offset out
        If EnPtI > EnPtI2 Then
            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K > EnPtI2 And K < EnPtI Then
                    stRange2(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange2(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        Else
            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K < EnPtI Then
                    stRange2(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange2(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next

            For J = 0 To J1Max  'Outer/Inner Loop
                K = J1Max - J
                If K > EnPtI2 Then
                    stRange2(2 + CLMN).ptX = stPolylineIn(K).ptX    '1.Outer line end to start
                    stRange2(2 + CLMN).ptY = stPolylineIn(K).ptY    'Outer/Inner Loop
                    CLMN = CLMN + 1
                End If
            Next
        End If
        ReDim Preserve stRange2(2 + CLMN - 1)
    End Sub

    ''' <summary>
    ''' Triangulates the closed polygon stStrtPoly into stTriAngle by clipping ears, n − 2 triangles
    ''' for n points. Each round tries vertices farthest from the origin first. A vertex is clipped
    ''' when removing it lowers AreaCal2 by its triangle's area (within 0.1) and every other
    ''' vertex's segment to the triangle's centroid passes the JdgLineIntSec check against a
    ''' triangle edge. The clipped vertex becomes TopPnt, and its two neighbours become the base
    ''' points. Reassigning the ByVal parameter leaves the caller's variable untouched.
    ''' </summary>
    Public Sub SansyaMain(stStrtPoly As Hairetsu.Point())

        Dim J, K, L, Cnt, iKMax, JKMAX, flg As Integer
        Dim ptX, ptY, ptXa, ptYa, ptXb, ptYb, ptXc, ptYc As Double
        Dim SQInterior, SqInterior2, SQAreaMin As Double
        Dim ptXY, MaxPtXY, ptXJkg, ptYJkg As Double
        Dim MinJ As Integer

        Dim stKouhoMin As New List(Of Integer)

        iKMax = UBound(stStrtPoly)
        ' An upper bound below 2 means fewer than three points. The message says the input points
        ' are insufficient and processing stops; Application.Exit asks the application to close,
        ' and Exit Sub leaves the routine.
        If iKMax < 2 Then
            MessageBox.Show("入力点が不足しています。" & vbCrLf &
                    "処理を中止します。", "エラー")
            Application.Exit()
            Exit Sub
        End If
        AreaCal2(stStrtPoly)
        Dim stStrtPoly2(), stStrtPoly3(2) As Hairetsu.Point

        If iKMax > 2 Then

            ' JKMAX is n − 3 for n points, so stTriAngle gets n − 2 slots, one per round. Example:
            ' with five points, rounds 0 and 1 clip down to four and then three points, and round
            ' 2 stores the remaining triangle in slot 2.
            JKMAX = iKMax - 2
            ReDim stTriAngle(JKMAX)
            For J = 0 To JKMAX

                ' SQInterior is the polygon's area at the start of the round. Each candidate's
                ' area test is measured against it.
                SQInterior = AreaCal2(stStrtPoly)

                ' iKMax is read again because the polygon loses one vertex after each accepted
                ' round.
                iKMax = UBound(stStrtPoly)

                ' SQAreaMin acts as a flag: 1 means try another candidate, and 0 means the
                ' candidate just tested was accepted. Starting at 1 lets the first candidate be
                ' picked. stKouhoMin lists the candidates already tried in this round.
                SQAreaMin = 1

                stKouhoMin.Clear()
                If iKMax > 2 Then

                    ' There are at most iKMax + 1 candidates. Once one is accepted, SQAreaMin
                    ' stays 0 and the remaining iterations do nothing.
                    For Cnt = 0 To iKMax

                        If SQAreaMin = 1 Then

                            SQAreaMin = 0
                            MaxPtXY = 0
                            ' Picks the untried vertex with the largest x² + y². On a tie the
                            ' lower index wins, because only a strictly larger value replaces the
                            ' current pick.
                            For K = 0 To iKMax
                                If Not stKouhoMin.Contains(K) Then
                                    ptX = stStrtPoly(K).ptX
                                    ptY = stStrtPoly(K).ptY
                                    ptXY = ptX ^ 2 + ptY ^ 2
                                    If MaxPtXY < ptXY Then
                                        MaxPtXY = ptXY

                                        MinJ = K
                                    End If
                                End If
                            Next

                            stKouhoMin.Add(MinJ)
                            L = 0
                            ' stStrtPoly2 is the polygon without the candidate and is used here
                            ' only for the area test.
                            ReDim stStrtPoly2(iKMax)
                            For K = 0 To iKMax
                                If K <> MinJ Then
                                    stStrtPoly2(L) = stStrtPoly(K)
                                    L = L + 1
                                End If
                            Next
                            ReDim Preserve stStrtPoly2(L - 1)

                            SqInterior2 = Math.Abs(AreaCal2(stStrtPoly2))

                            ' Neighbours wrap around: vertex 0 pairs with the last vertex and
                            ' vertex 1, and the last vertex pairs with the one before it and
                            ' vertex 0.
                            If MinJ = 0 Then
                                ptXa = stStrtPoly(iKMax).ptX
                                ptYa = stStrtPoly(iKMax).ptY
                                ptXb = stStrtPoly(0).ptX
                                ptYb = stStrtPoly(0).ptY
                                ptXc = stStrtPoly(1).ptX
                                ptYc = stStrtPoly(1).ptY
                                Dim JknX, JknY As Double

                                JknX = (ptXa + ptXb + ptXc) / 3
                                JknY = (ptYa + ptYb + ptYc) / 3
                                stStrtPoly3(0).ptX = ptXa
                                stStrtPoly3(0).ptY = ptYa
                                stStrtPoly3(1).ptX = ptXb
                                stStrtPoly3(1).ptY = ptYb
                                stStrtPoly3(2).ptX = ptXc
                                stStrtPoly3(2).ptY = ptYc

                                Dim SqInterior3 As Double
                                SqInterior3 = AreaCal2(stStrtPoly3)

                                ' Passes when removing the vertex lowers the polygon's area by its
                                ' triangle's area, to within 0.1.
                                If Math.Abs(SqInterior2 - (SQInterior - SqInterior3)) < 0.1 Then
                                    'Judgment that the target point inside the triangle
                                    'Judgement is only need of another points

                                    For Cnt3 = 0 To iKMax
                                        ' The triangle's own three vertices are skipped. For every
                                        ' other vertex, the segment from the centroid must cross a
                                        ' triangle edge; if none does, flg stays 0 and SQAreaMin
                                        ' returns to 1, which rejects the candidate.
                                        If Not (Cnt3 = 0 _
                                        Or Cnt3 = iKMax _
                                        Or Cnt3 = 1) Then

                                            ptXJkg = stStrtPoly(Cnt3).ptX
                                            ptYJkg = stStrtPoly(Cnt3).ptY
                                            flg = 0
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXa, ptYa, ptXb, ptYb) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXb, ptYb, ptXc, ptYc) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXc, ptYc, ptXa, ptYa) = True Then
                                                flg = 1
                                            End If
                                            If flg = 0 Then
                                                SQAreaMin = 1
                                            End If
                                        End If
                                    Next

                                    ' Stored only when no other vertex failed the check. If no
                                    ' candidate is accepted in the round, slot J is left as it
                                    ' was.
                                    If SQAreaMin = 0 Then
                                        stTriAngle(J).TopPnt = stStrtPoly(0)
                                        stTriAngle(J).BasePntA = stStrtPoly(iKMax)
                                        stTriAngle(J).BasePntB = stStrtPoly(1)
                                    End If

                                Else
                                    SQAreaMin = 1
                                End If

                            ElseIf MinJ = iKMax Then
                                ptXa = stStrtPoly(iKMax - 1).ptX
                                ptYa = stStrtPoly(iKMax - 1).ptY
                                ptXb = stStrtPoly(iKMax).ptX
                                ptYb = stStrtPoly(iKMax).ptY
                                ptXc = stStrtPoly(0).ptX
                                ptYc = stStrtPoly(0).ptY
                                Dim JknX, JknY As Double
                                JknX = (ptXa + ptXb + ptXc) / 3
                                JknY = (ptYa + ptYb + ptYc) / 3
                                stStrtPoly3(0).ptX = ptXa
                                stStrtPoly3(0).ptY = ptYa
                                stStrtPoly3(1).ptX = ptXb
                                stStrtPoly3(1).ptY = ptYb
                                stStrtPoly3(2).ptX = ptXc
                                stStrtPoly3(2).ptY = ptYc

                                Dim SqInterior3 As Double
                                SqInterior3 = AreaCal2(stStrtPoly3)

                                If Math.Abs(SqInterior2 - (SQInterior - SqInterior3)) < 0.1 Then
                                    'Judgment that the target point inside the triangle
                                    'Judgement is only need of another points

                                    For Cnt3 = 0 To iKMax
                                        If Not (Cnt3 = iKMax - 1 _
                                        Or Cnt3 = iKMax _
                                        Or Cnt3 = 0) Then

                                            ptXJkg = stStrtPoly(Cnt3).ptX
                                            ptYJkg = stStrtPoly(Cnt3).ptY
                                            flg = 0
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXa, ptYa, ptXb, ptYb) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXb, ptYb, ptXc, ptYc) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXc, ptYc, ptXa, ptYa) = True Then
                                                flg = 1
                                            End If
                                            If flg = 0 Then
                                                SQAreaMin = 1
                                            End If
                                        End If
                                    Next

                                    If SQAreaMin = 0 Then
                                        stTriAngle(J).TopPnt = stStrtPoly(iKMax)
                                        stTriAngle(J).BasePntA = stStrtPoly(iKMax - 1)
                                        stTriAngle(J).BasePntB = stStrtPoly(0)
                                    End If

                                Else
                                    SQAreaMin = 1
                                End If
                            Else

                                ptXa = stStrtPoly(MinJ - 1).ptX
                                ptYa = stStrtPoly(MinJ - 1).ptY
                                ptXb = stStrtPoly(MinJ).ptX
                                ptYb = stStrtPoly(MinJ).ptY
                                ptXc = stStrtPoly(MinJ + 1).ptX
                                ptYc = stStrtPoly(MinJ + 1).ptY
                                Dim JknX, JknY As Double
                                JknX = (ptXa + ptXb + ptXc) / 3
                                JknY = (ptYa + ptYb + ptYc) / 3
                                stStrtPoly3(0).ptX = ptXa
                                stStrtPoly3(0).ptY = ptYa
                                stStrtPoly3(1).ptX = ptXb
                                stStrtPoly3(1).ptY = ptYb
                                stStrtPoly3(2).ptX = ptXc
                                stStrtPoly3(2).ptY = ptYc

                                Dim SqInterior3 As Double
                                SqInterior3 = AreaCal2(stStrtPoly3)

                                ' Example: the square (0,0),(2,0),(2,2),(0,2) has area 4. The
                                ' first candidate is (2,2), with x² + y² = 8. Its triangle
                                ' (2,0),(2,2),(0,2) has area 2, and the polygon without it also
                                ' has area 2 = 4 − 2, so the area test passes. At a reflex corner
                                ' the area grows instead, so the test fails unless the triangle is
                                ' very small.
                                If Math.Abs(SqInterior2 - (SQInterior - SqInterior3)) < 0.1 Then
                                    'Judgment that the target point inside the triangle
                                    'Judgement is only need of another points

                                    For Cnt3 = 0 To iKMax
                                        If Not (Cnt3 = MinJ - 1 _
                                        Or Cnt3 = MinJ _
                                        Or Cnt3 = MinJ + 1) Then

                                            ptXJkg = stStrtPoly(Cnt3).ptX
                                            ptYJkg = stStrtPoly(Cnt3).ptY
                                            flg = 0
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXa, ptYa, ptXb, ptYb) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXb, ptYb, ptXc, ptYc) = True Then
                                                flg = 1
                                            End If
                                            If MyCal.JdgLineIntSec(JknX, JknY, ptXJkg, ptYJkg, ptXc, ptYc, ptXa, ptYa) = True Then
                                                flg = 1
                                            End If
                                            If flg = 0 Then
                                                SQAreaMin = 1
                                            End If
                                        End If
                                    Next

                                    If SQAreaMin = 0 Then
                                        stTriAngle(J).TopPnt = stStrtPoly(MinJ)
                                        stTriAngle(J).BasePntA = stStrtPoly(MinJ - 1)
                                        stTriAngle(J).BasePntB = stStrtPoly(MinJ + 1)
                                    End If

                                Else
                                    SQAreaMin = 1
                                End If
                            End If

                        End If
                    Next

                    ' Removes the accepted vertex, so the next round works on one point fewer. If
                    ' every candidate was rejected, the polygon is unchanged, and the next round
                    ' searches it again with stKouhoMin cleared.
                    If SQAreaMin = 0 Then
                        ReDim stStrtPoly2(iKMax - 1)
                        L = 0

                        For K = 0 To iKMax
                            If K <> MinJ Then
                                stStrtPoly2(L) = stStrtPoly(K)
                                L = L + 1
                            End If
                        Next
                        ReDim Preserve stStrtPoly2(L - 1)
                        stStrtPoly = stStrtPoly2
                    End If

                Else
                    ' When three points are left, their triangle fills the last slot, JKMAX,
                    ' whichever round this is.
                    stTriAngle(JKMAX).TopPnt = stStrtPoly(0)
                    stTriAngle(JKMAX).BasePntA = stStrtPoly(1)
                    stTriAngle(JKMAX).BasePntB = stStrtPoly(2)

                End If
            Next

        Else
            ' With exactly three input points, the polygon itself is the only triangle.
            ReDim stTriAngle(0)
            stTriAngle(0).TopPnt = stStrtPoly(0)
            stTriAngle(0).BasePntA = stStrtPoly(1)
            stTriAngle(0).BasePntB = stStrtPoly(2)
        End If

    End Sub


End Module
