' Reads a settings file into class fields and builds a closed outline from its line segments;
' TextOprtn then picks a character size from the tables this routine fills. TextIn first reads
' single-character settings, a layer scale list and ten-entry width and height tables, each found
' by the prefix of a line. Lines that start with a space become segments in stLine and stPolyline.
' Segments are then chained end to end, matching endpoints within 0.0001, into stPolylineRng until
' the chain returns to its start.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text

Partial Public Class TextWork

    Public Sub TextIn() 'ID=20220409

        Dim i As Integer
        Dim j As Integer
        Dim p As Integer, q As Integer
        Dim X1 As Double, Y1 As Double
        Dim X2 As Double, Y2 As Double
        Dim X3 As Double, Y3 As Double
        Dim X4 As Double, Y4 As Double
        Dim KK As Integer
        Dim ArrWord(9) As Integer
        Dim ML(4) As String
        Dim KankaLen(3) As Integer

        Dim S As String

        sArrayJ = File.ReadAllLines(sFilePathJ, Encoding.Default)

        For i = 0 To UBound(sArrayJ)
            S = sArrayJ(i)
            ' Each setting is the last character of its line, and a later matching line overrides
            ' an earlier one; CInt throws if that character is not numeric.
            If Left(S, 2) = "lg" Then sLayerG = Right(S, 1)
            If Left(S, 2) = "ly" Then sLayerY = Right(S, 1)
            If Left(S, 2) = "lc" Then iLnType = CInt(Right(S, 1))
            If Left(S, 2) = "lt" Then iLtType = CInt(Right(S, 1))
            If Left(S, 2) = "cn" Then iTxtType = CInt(Right(S, 1))
        Next i

        ' A missing "cn" line, or "cn 0", means type 10, so after this iTxtType is never 0.
        If iTxtType = 0 Then iTxtType = 10

        Dim sHs As String
        sHs = "hs 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100 1" '06/06/02

        ' The last "hs" line in the file wins over the built-in default.
        For i = 0 To UBound(sArrayJ)
            S = sArrayJ(i)
            If Left(S, 2) = "hs" Then
                sHs = S     '06/06/02
            End If
        Next i

        Dim TG As Integer, LN As Integer
        Dim word As Object

        'ｈｓ　１００　９０．５　８１．１　７３．３・・・をレイヤー配列に入れる
        i = 0
        For Each word In LayerSep(sHs)
            iLyrNm(i) = Val(word)
            i = i + 1
        Next
        ' Letters a to f in either case give 10 to 15; any other value goes through Val, so a
        ' non-digit gives layer 0.
        If sLayerG = "a" Or sLayerG = "A" Then
            TG = 10
        ElseIf sLayerG = "b" Or sLayerG = "B" Then
            TG = 11
        ElseIf sLayerG = "c" Or sLayerG = "C" Then
            TG = 12
        ElseIf sLayerG = "d" Or sLayerG = "D" Then
            TG = 13
        ElseIf sLayerG = "e" Or sLayerG = "E" Then
            TG = 14
        ElseIf sLayerG = "f" Or sLayerG = "F" Then
            TG = 15
        Else
            TG = CInt(Val(sLayerG))
        End If
        '
        iScale = 1 / iLyrNm(TG)

        For i = 0 To UBound(sArrayJ)
            S = sArrayJ(i)
            If Left(S, 3) = "hcw" Then ' "hcw."の後に03/02/16
                j = 0
                ' ArrWord holds the positions of the first ten spaces from index 3. For "hcw 1 2 3
                ' 4 5 6 7 8 9 10", sCW(0) to sCW(8) get "1" to "9" and sCW(9) gets " 10", keeping
                ' its leading space. Fewer than ten spaces gives a -1 position, and Substring then
                ' throws.
                ArrWord(0) = S.IndexOf(" ", 3)
                For j = 1 To 9
                    ArrWord(j) = S.IndexOf(" ", ArrWord(j - 1) + 1)
                Next j

                j = 0
                For j = 1 To 9
                    sCW(j - 1) = S.Substring(ArrWord(j - 1) + 1, ArrWord(j) - ArrWord(j - 1) - 1)
                Next j

                j = 10
                sCW(9) = S.Substring(ArrWord(j - 1))
            End If

            If Left(S, 3) = "hch" Then ' "hch."の後に03/02/16

                j = 0
                ArrWord(0) = S.IndexOf(" ", 3)
                For j = 1 To 9
                    ArrWord(j) = S.IndexOf(" ", ArrWord(j - 1) + 1)
                Next j

                j = 0
                For j = 1 To 9
                    sCH(j - 1) = S.Substring(ArrWord(j - 1) + 1, ArrWord(j) - ArrWord(j - 1) - 1)
                Next j

                j = 10
                sCH(9) = S.Substring(ArrWord(j - 1))
            End If
        Next i

        Dim LN1 As Integer
        Dim LC As Integer
        Dim LA As Integer
        Dim MI As Integer
        LN1 = 0
        LN = UBound(sArrayJ)
        LC = 0 '06/04/18
        ' This first pass only counts segment lines: lines that start with a space and are not
        ' exactly one space. The arrays can then be sized before they are filled.
        For i = 0 To LN
            S = sArrayJ(i)
            If (Left(S, 1) = " " And Left(S, 2) <> " ") Then
                LC = LC + 1
                LN1 = 1
            End If
        Next i

        If LC <> 0 Then
            ' stLine gets one slot per segment and stPolyline two. With no segments both become
            ' one-element arrays of zero points.
            ReDim stLine(LC - 1)
        Else
            ReDim stLine(0)
        End If
        If LC <> 0 Then
            ReDim stPolyline(LC * 2 - 1)
        Else
            ReDim stPolyline(0)
        End If

        If LN1 = 1 Then
            LC = 0
            LA = 0
            For i = 0 To LN
                S = sArrayJ(i)
                If (Left(S, 1) = " " And Left(S, 2) <> " ") Then
                    MI = Len(S)            '"l 　１　２　３　４"の長さがMI
                    j = 0
                    ' InStr gives 1-based positions of the first four spaces. For " 0 0 10 5"
                    ' these are 1, 3, 5 and 8, so ML(1) to ML(3) are "0 ", "0 " and "10 " and
                    ' ML(4) is "5". Val ignores the trailing spaces, giving start (0,0) and end
                    ' (10,5).
                    KankaLen(0) = InStr(1, S, " ", CompareMethod.Text)
                    For j = 1 To 3
                        KankaLen(j) = InStr(KankaLen(j - 1) + 1, S, " ", CompareMethod.Text)
                    Next j
                    j = 0
                    ML(0) = Left(S, KankaLen(0))
                    For j = 1 To 3
                        ML(j) = Mid(S, KankaLen(j - 1) + 1, KankaLen(j) - KankaLen(j - 1))
                    Next j

                    j = 4
                    ML(4) = Right(S, MI - KankaLen(j - 1))

                    '
                    stLine(LC).stPoint.ptX = Val(ML(1))
                    stLine(LC).stPoint.ptY = Val(ML(2))
                    stLine(LC).enPoint.ptX = Val(ML(3))
                    stLine(LC).enPoint.ptY = Val(ML(4))
                    LC = LC + 1
                    ' stPolyline stores each segment as two consecutive points, so LA moves by 2
                    ' per segment.
                    stPolyline(LA).ptX = Val(ML(1))
                    stPolyline(LA).ptY = Val(ML(2))
                    stPolyline(LA + 1).ptX = Val(ML(3))
                    stPolyline(LA + 1).ptY = Val(ML(4))
                    LA = LA + 2
                End If
            Next i
        End If

        LN = UBound(stLine)
        ' Room for twice the segment count minus one points, since a chain can revisit segments.
        ReDim stPolylineRng(LN * 2) 'stPolyline
        OnlySiteFlg = 0                  '06/05/26

        ' Each segment in turn is tried as the start of a chain until one closes.
        For i = 0 To UBound(stLine)
            If OnlySiteFlg = 1 Then Exit For
            p = 0
            q = 0
            LC = 0
            ' The first pass always runs because LC is 0. Later passes run only while the previous
            ' pass found a connecting segment.
            Do While (OnlySiteFlg = 0 And q = 1) Or (LC = 0)

                ' p counts passes and stops the chain after LN+1 steps. Without it, two segments
                ' sharing an endpoint could hand the chain back and forth forever.
                If (p = LN + 1) Then
                    Exit Do                 '06/01/29
                End If

                If LC = 0 Then
                    X1 = stLine(i).stPoint.ptX   '06/02/05
                    Y1 = stLine(i).stPoint.ptY   '06/02/05
                    X2 = stLine(i).enPoint.ptX   '06/02/05
                    Y2 = stLine(i).enPoint.ptY   '06/02/05
                    KK = i                 '06/03/11
                Else          '06/01/30
                    If (q = 1) Then   '06/02/21
                        ' The chain is closed when the free end X4,Y4 meets the start X1,Y1. Exit
                        ' For here leaves the outer loop over i, not the Do.
                        If (LC <> 0 And (Math.Abs((X1 - X4)) < 0.0001 And Math.Abs((Y1 - Y4)) < 0.0001)) Then
                            stPolylineRng(LC).ptX = X4
                            stPolylineRng(LC).ptY = Y4
                            MessageBox.Show("閉じた領域が見つかりました。" & vbCrLf & "変更する際は「取消」を押して入力します。", "通知")
                            OnlySiteFlg = 1
                            Exit For
                        End If                 '06/02/14
                        ' Otherwise the free end becomes the point to match next.
                        X2 = X4
                        Y2 = Y4
                    End If
                End If
                q = 0 '06/02/12

                ' Only the segment just used (KK) is skipped, and the first match by index wins.
                ' Matching a start continues from that segment's end, and matching an end
                ' continues from its start, so segment direction does not matter.
                For j = 0 To LN
                    If j <> KK Then '06/03/11
                        X3 = stLine(j).stPoint.ptX         '06/02/05
                        Y3 = stLine(j).stPoint.ptY
                        If (Math.Abs((X2 - X3)) < 0.0001 And Math.Abs((Y2 - Y3)) < 0.0001) Then
                            ' The chain's start point goes at index 0 only when the first link is
                            ' found.
                            If (LC = 0) Then
                                stPolylineRng(0).ptX = X1
                                stPolylineRng(0).ptY = Y1
                                LC = LC + 1
                            End If
                            stPolylineRng(LC).ptX = X3
                            stPolylineRng(LC).ptY = Y3
                            X4 = stLine(j).enPoint.ptX   '06/02/05
                            Y4 = stLine(j).enPoint.ptY
                            LC = LC + 1
                            q = 1 '06/02/12
                            KK = j '06/03/11
                            Exit For              '060311
                        End If

                        X3 = stLine(j).enPoint.ptX         '06/02/05
                        Y3 = stLine(j).enPoint.ptY
                        If (Math.Abs((X2 - X3)) < 0.0001 And Math.Abs((Y2 - Y3)) < 0.0001) Then
                            If (LC = 0) Then
                                stPolylineRng(0).ptX = X1
                                stPolylineRng(0).ptY = Y1
                                LC = LC + 1
                            End If
                            stPolylineRng(LC).ptX = X3
                            stPolylineRng(LC).ptY = Y3
                            X4 = stLine(j).stPoint.ptX   '06/02/05
                            Y4 = stLine(j).stPoint.ptY
                            LC = LC + 1
                            q = 1
                            KK = j
                            Exit For
                        End If
                    End If
                Next j
                p = p + 1
            Loop
        Next i
        If OnlySiteFlg = 1 Then   '06/05/30
            ' Trims the outline to points 0 to LC, whose last point repeats the first. With no
            ' closed loop the array keeps its full size and whatever the last attempt wrote.
            ReDim Preserve stPolylineRng(LC)
        End If
        ' Arrays are reference types, so OrgnLine and stLine share one array until either is
        ' ReDimmed.
        OrgnLine = stLine 'ID=20220403
    End Sub

    Public Sub TextOprtn() 'ID=20220409
        ' A nonzero iCngTxtType overrides iTxtType, and type n takes table entry n-1. After TextIn
        ' the default type 10 therefore reads sCW(9).
        If iCngTxtType = 0 Then
            If iTxtType = 0 Then
                siTxtTypeW = CSng(sCW(0))
            Else
                siTxtTypeW = CSng(sCW(iTxtType - 1)) '060313
            End If
        Else
            siTxtTypeW = CSng(sCW(iCngTxtType - 1))
        End If

        If iCngTxtType = 0 Then
            ' Type 0 reads entry 0, the same as type 1.
            If iTxtType = 0 Then
                siTxtTypeH = CSng(sCH(iTxtType)) '060313
            Else
                siTxtTypeH = CSng(sCH(iTxtType - 1)) '060313
            End If
        Else
            siTxtTypeH = CSng(sCH(iCngTxtType - 1))
        End If
    End Sub

End Class
