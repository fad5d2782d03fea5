' Expands iLine to one entry per dLoadWide entry, then drops each entry whose dLoadWide is
' BorderType.TAPER from both arrays, so iLine and dLoadWide end the same length and order.
Partial Public Class ModelWork

    'ロード時保存していたLine情報から幅員0のLine情報を削除する
    Public Sub LineNumAdjust()
        Dim i, NumCnt, L2 As Integer
        L2 = UBound(dLoadWide)
        ReDim iLine2(L2)
        NumCnt = 0
        For i = 0 To L2
            ' A width of 4 or more repeats the previous iLine value without using up an iLine
            ' entry; NumCnt counts these extra entries.
            If dLoadWide(i) >= 4 Then
                iLine2(i) = iLine(i - 1 - NumCnt)
                NumCnt += 1
            Else
                iLine2(i) = iLine(i - NumCnt)
            End If
        Next i
        NumCnt = 0
        For i = 0 To L2
            If dLoadWide(i) = BorderType.TAPER Then
                NumCnt += 1
            Else
                iLine2(i - NumCnt) = iLine2(i)
            End If
        Next i
        ReDim Preserve iLine2(L2 - NumCnt)
        NumCnt = 0
        For i = 0 To L2
            If dLoadWide(i) <> BorderType.TAPER Then
                dLoadWide(i - NumCnt) = dLoadWide(i)
            Else
                NumCnt += 1
            End If
        Next i
        ReDim Preserve dLoadWide(L2 - NumCnt)
        iLine = iLine2

    End Sub
End Class
