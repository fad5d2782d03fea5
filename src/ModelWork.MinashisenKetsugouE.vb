' Adjusts a closed chain of line segments held in stLineC so that each pair of neighbours,
' including the last and the first, meets at one shared corner point, and writes the adjusted
' segments into stLineC2. When CngFlg is 1, it first re-aligns iLine with dLoadWide and drops
' every entry whose dLoadWide value is BorderType.TAPER; otherwise dLoadWide is taken from
' dLoadWideS. Each join is then either kept as is, moved to the intersection of the two extended
' lines, or left open. An open join is bridged by a new segment with dLoadWide value 2. The
' rebuilt segment list goes back into stLineC, with matching values in dLoadWide2 and iLine2.
Imports ClassLibraryThings
Imports System.Math

Partial Public Class ModelWork

    Public Sub MinashisenKetsugouE()

        Dim i As Integer
        Dim x0, y0, x1, y1 As Double
        Dim itemp As Integer

        Dim x2, y2, x3, y3 As Double
        Dim a1, b1, a2, b2 As Double

        If CngFlg = 1 Then

            ' In iLine, each entry with dLoadWide value 4 or more has no slot of its own, so
            ' iLine2 repeats the preceding iLine entry there; itemp counts those gaps. For
            ' example, with values {1,5,1} and iLine {A,B}, iLine2 becomes {A,A,B}.
            Dim ii As Integer = UBound(dLoadWide)
            ReDim iLine2(ii)

            itemp = 0
            For i = 0 To ii
                If dLoadWide(i) >= 4 Then
                    iLine2(i) = iLine(i - 1 - itemp)
                    itemp = itemp + 1
                Else
                    iLine2(i) = iLine(i - itemp)
                End If
            Next i

            ' This packs iLine2 in place, moving each non-TAPER entry down over the removed ones.
            ' Writing to i - itemp never overtakes the read index i.
            itemp = 0
            For i = 0 To ii
                If dLoadWide(i) = BorderType.TAPER Then
                    itemp = itemp + 1
                Else
                    iLine2(i - itemp) = iLine2(i)
                End If
            Next i
            ReDim Preserve iLine2(ii - itemp)

            ' This uses the same in-place packing on dLoadWide, so it stays index-aligned with
            ' iLine2.
            itemp = 0
            For i = 0 To ii
                If dLoadWide(i) <> BorderType.TAPER Then
                    dLoadWide(i - itemp) = dLoadWide(i)
                Else
                    itemp = itemp + 1
                End If
            Next i
            ' ReDim Preserve keeps the leading elements, so stLineC is cut to the same count as
            ' the packed arrays.
            ReDim Preserve dLoadWide(ii - itemp)
            ReDim Preserve stLineC(ii - itemp)

            ' Both names now share one array. The later ReDim of iLine2 allocates a fresh array,
            ' so iLine keeps these values while iLine2 is rebuilt from it.
            iLine = iLine2
        Else
            dLoadWide = dLoadWideS
        End If

        Dim ii2 As Integer
        ii2 = UBound(stLineC)
        ' stLineC2 only ever gets corner points: the end of segment i and the start of segment i +
        ' 1. A segment's start is set by the join before it, and segment 0's start is set by the
        ' closing join further down.
        ReDim stLineC2(ii2)
        ' iFlg(i) = 1 marks that the join after segment i stays open and needs a bridge segment.
        ' imsCng counts such joins.
        Dim iFlg(ii2) As Integer
        Dim imsCng As Integer = 0

        ' Segment i runs from (x0,y0) to (x1,y1), and segment i + 1 runs from (x2,y2) to (x3,y3).
        For i = 0 To ii2 - 1

            x0 = stLineC(i).stPoint.ptX
            y0 = stLineC(i).stPoint.ptY
            x1 = stLineC(i).enPoint.ptX
            y1 = stLineC(i).enPoint.ptY
            x2 = stLineC(i + 1).stPoint.ptX
            y2 = stLineC(i + 1).stPoint.ptY
            x3 = stLineC(i + 1).enPoint.ptX
            y3 = stLineC(i + 1).enPoint.ptY

            ' If the endpoints already coincide within 0.0001, both sides keep their own original
            ' coordinates.
            If Abs(x1 - x2) < 0.0001 And Abs(y1 - y2) < 0.0001 Then
                stLineC2(i).enPoint.ptX = x1
                stLineC2(i + 1).stPoint.ptX = x2
                stLineC2(i).enPoint.ptY = y1
                stLineC2(i + 1).stPoint.ptY = y2
            ElseIf bRoadMinashInt = 1 Then
                If x1 <> x0 And x3 <> x2 Then

                    ' The intercept is the average of y - a*x over both endpoints. For (0,0)-(1,1)
                    ' that gives a1 = 1 and b1 = 0, and for (3,0)-(4,-1) it gives a2 = -1 and b2 =
                    ' 3.
                    a1 = (y1 - y0) / (x1 - x0)
                    b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                    a2 = (y3 - y2) / (x3 - x2)
                    b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                    ' Near-equal slopes have no usable intersection, so both sides snap to the end
                    ' of the first segment.
                    If Abs(a1 - a2) < 0.0001 Then

                        stLineC2(i).enPoint.ptX = x1
                        stLineC2(i + 1).stPoint.ptX = x1
                        stLineC2(i).enPoint.ptY = y1
                        stLineC2(i + 1).stPoint.ptY = y1

                    Else

                        ' Solving a1*x + b1 = a2*x + b2 gives this point. With the numbers above,
                        ' x = 3/2 = 1.5 and y = (3 - 0)/2 = 1.5, so the corner is (1.5,1.5).
                        stLineC2(i).enPoint.ptX = (b2 - b1) / (a1 - a2)
                        stLineC2(i + 1).stPoint.ptX = (b2 - b1) / (a1 - a2)
                        stLineC2(i).enPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)
                        stLineC2(i + 1).stPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)

                    End If

                ElseIf x1 - x0 = 0 And x3 <> x2 Then
                    ' The first segment is vertical, so the corner lies at its x on the second
                    ' line.
                    a2 = (y3 - y2) / (x3 - x2)
                    b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                    stLineC2(i).enPoint.ptX = x0
                    stLineC2(i + 1).stPoint.ptX = x0
                    stLineC2(i).enPoint.ptY = a2 * x0 + b2
                    stLineC2(i + 1).stPoint.ptY = a2 * x0 + b2
                ElseIf x3 - x2 = 0 And x1 - x0 <> 0 Then
                    ' The second segment is vertical, so the corner lies at x2 on the first line.
                    ' For example, (0,0)-(1,0) followed by (2,1)-(2,3) gives the corner (2,0).
                    a1 = (y1 - y0) / (x1 - x0)
                    b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                    stLineC2(i).enPoint.ptX = x2
                    stLineC2(i + 1).stPoint.ptX = x2
                    stLineC2(i).enPoint.ptY = a1 * x2 + b1
                    stLineC2(i + 1).stPoint.ptY = a1 * x2 + b1
                Else
                    ' Both segments are vertical, which leaves no single intersection, so the end
                    ' of the first segment is used.
                    stLineC2(i).enPoint.ptX = x1
                    stLineC2(i + 1).stPoint.ptX = x1
                    stLineC2(i).enPoint.ptY = y1
                    stLineC2(i + 1).stPoint.ptY = y1
                End If
            Else

                ' If exactly one of the two neighbours has a dLoadWide value above 1, the gap is
                ' kept open and flagged for a bridge. Otherwise the join is closed the same way as
                ' in the branch above.
                If (dLoadWide(i) > 1 And dLoadWide(i + 1) <= 1) Or
                (dLoadWide(i) <= 1 And dLoadWide(i + 1) > 1) Then
                    stLineC2(i).enPoint.ptX = x1
                    stLineC2(i + 1).stPoint.ptX = x2
                    stLineC2(i).enPoint.ptY = y1
                    stLineC2(i + 1).stPoint.ptY = y2
                    imsCng = imsCng + 1
                    iFlg(i) = 1
                ElseIf x1 <> x0 And x3 <> x2 Then

                    a1 = (y1 - y0) / (x1 - x0)
                    b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                    a2 = (y3 - y2) / (x3 - x2)
                    b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                    If Abs(a1 - a2) < 0.0001 Then

                        stLineC2(i).enPoint.ptX = x1
                        stLineC2(i + 1).stPoint.ptX = x1
                        stLineC2(i).enPoint.ptY = y1
                        stLineC2(i + 1).stPoint.ptY = y1

                    Else

                        stLineC2(i).enPoint.ptX = (b2 - b1) / (a1 - a2)
                        stLineC2(i + 1).stPoint.ptX = (b2 - b1) / (a1 - a2)
                        stLineC2(i).enPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)
                        stLineC2(i + 1).stPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)

                    End If

                ElseIf x1 - x0 = 0 And x3 <> x2 Then
                    a2 = (y3 - y2) / (x3 - x2)
                    b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                    stLineC2(i).enPoint.ptX = x0
                    stLineC2(i + 1).stPoint.ptX = x0
                    stLineC2(i).enPoint.ptY = a2 * x0 + b2
                    stLineC2(i + 1).stPoint.ptY = a2 * x0 + b2
                ElseIf x3 - x2 = 0 And x1 - x0 <> 0 Then
                    a1 = (y1 - y0) / (x1 - x0)
                    b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                    stLineC2(i).enPoint.ptX = x2
                    stLineC2(i + 1).stPoint.ptX = x2
                    stLineC2(i).enPoint.ptY = a1 * x2 + b1
                    stLineC2(i + 1).stPoint.ptY = a1 * x2 + b1
                Else
                    stLineC2(i).enPoint.ptX = x1
                    stLineC2(i + 1).stPoint.ptX = x1
                    stLineC2(i).enPoint.ptY = y1
                    stLineC2(i + 1).stPoint.ptY = y1

                End If
            End If

        Next i

        ' The closing join pairs the last segment with segment 0, which closes the chain. With a
        ' single segment (ii2 = 0), the loop above does not run and that segment is joined to
        ' itself.
        i = ii2
        x0 = stLineC(ii2).stPoint.ptX
        y0 = stLineC(ii2).stPoint.ptY
        x1 = stLineC(ii2).enPoint.ptX
        y1 = stLineC(ii2).enPoint.ptY
        x2 = stLineC(0).stPoint.ptX
        y2 = stLineC(0).stPoint.ptY
        x3 = stLineC(0).enPoint.ptX
        y3 = stLineC(0).enPoint.ptY

        ' These branches repeat the pairwise join rules, with segment 0 standing in for segment i
        ' + 1.
        If Abs(x1 - x2) < 0.0001 And Abs(y1 - y2) < 0.0001 Then
            stLineC2(i).enPoint.ptX = x1
            stLineC2(0).stPoint.ptX = x2
            stLineC2(i).enPoint.ptY = y1
            stLineC2(0).stPoint.ptY = y2
        ElseIf bRoadMinashInt = 1 Then
            If x1 <> x0 And x3 <> x2 Then

                a1 = (y1 - y0) / (x1 - x0)
                b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                a2 = (y3 - y2) / (x3 - x2)
                b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                If Abs(a1 - a2) < 0.0001 Then

                    stLineC2(i).enPoint.ptX = x1
                    stLineC2(0).stPoint.ptX = x1
                    stLineC2(i).enPoint.ptY = y1
                    stLineC2(0).stPoint.ptY = y1

                Else

                    stLineC2(i).enPoint.ptX = (b2 - b1) / (a1 - a2)
                    stLineC2(0).stPoint.ptX = (b2 - b1) / (a1 - a2)
                    stLineC2(i).enPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)
                    stLineC2(0).stPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)

                End If

            ElseIf x1 - x0 = 0 And x3 <> x2 Then
                a2 = (y3 - y2) / (x3 - x2)
                b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                stLineC2(i).enPoint.ptX = x0
                stLineC2(0).stPoint.ptX = x0
                stLineC2(i).enPoint.ptY = a2 * x0 + b2
                stLineC2(0).stPoint.ptY = a2 * x0 + b2
            ElseIf x3 - x2 = 0 And x1 - x0 <> 0 Then
                a1 = (y1 - y0) / (x1 - x0)
                b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                stLineC2(i).enPoint.ptX = x2
                stLineC2(0).stPoint.ptX = x2
                stLineC2(i).enPoint.ptY = a1 * x2 + b1
                stLineC2(0).stPoint.ptY = a1 * x2 + b1
            Else
                stLineC2(i).enPoint.ptX = x1
                stLineC2(0).stPoint.ptX = x1
                stLineC2(i).enPoint.ptY = y1
                stLineC2(0).stPoint.ptY = y1
            End If
        Else

            If (dLoadWide(i) > 1 And dLoadWide(0) <= 1) Or
            (dLoadWide(i) <= 1 And dLoadWide(0) > 1) Then
                stLineC2(i).enPoint.ptX = x1
                stLineC2(0).stPoint.ptX = x2
                stLineC2(i).enPoint.ptY = y1
                stLineC2(0).stPoint.ptY = y2
                imsCng = imsCng + 1
                ' This flag sits on the last index, so the bridge for this join is appended after
                ' the final segment.
                iFlg(ii2) = 1
            ElseIf x1 <> x0 And x3 <> x2 Then

                a1 = (y1 - y0) / (x1 - x0)
                b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                a2 = (y3 - y2) / (x3 - x2)
                b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                If Abs(a1 - a2) < 0.0001 Then

                    stLineC2(i).enPoint.ptX = x1
                    stLineC2(0).stPoint.ptX = x1
                    stLineC2(i).enPoint.ptY = y1
                    stLineC2(0).stPoint.ptY = y1

                Else

                    stLineC2(i).enPoint.ptX = (b2 - b1) / (a1 - a2)
                    stLineC2(0).stPoint.ptX = (b2 - b1) / (a1 - a2)
                    stLineC2(i).enPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)
                    stLineC2(0).stPoint.ptY = (a1 * b2 - a2 * b1) / (a1 - a2)

                End If

            ElseIf x1 - x0 = 0 And x3 <> x2 Then
                a2 = (y3 - y2) / (x3 - x2)
                b2 = ((y2 + y3) - a2 * (x2 + x3)) / 2

                stLineC2(i).enPoint.ptX = x0
                stLineC2(0).stPoint.ptX = x0
                stLineC2(i).enPoint.ptY = a2 * x0 + b2
                stLineC2(0).stPoint.ptY = a2 * x0 + b2
            ElseIf x3 - x2 = 0 And x1 - x0 <> 0 Then
                a1 = (y1 - y0) / (x1 - x0)
                b1 = ((y0 + y1) - a1 * (x0 + x1)) / 2

                stLineC2(i).enPoint.ptX = x2
                stLineC2(0).stPoint.ptX = x2
                stLineC2(i).enPoint.ptY = a1 * x2 + b1
                stLineC2(0).stPoint.ptY = a1 * x2 + b1
            Else
                stLineC2(i).enPoint.ptX = x1
                stLineC2(0).stPoint.ptX = x1
                stLineC2(i).enPoint.ptY = y1
                stLineC2(0).stPoint.ptY = y1
            End If
        End If

        ' Each open join adds one slot. ReDim Preserve keeps the existing elements, but they are
        ' all overwritten below from stLineC2.
        ReDim Preserve stLineC(ii2 + imsCng)
        ReDim dLoadWide2(ii2 + imsCng)
        ReDim iLine2(ii2 + imsCng)

        ' itemp counts the bridges inserted so far, so original segment i lands at i + itemp. The
        ' loop reads only stLineC2, dLoadWide and iLine, so writing into stLineC cannot clobber
        ' input still needed.
        itemp = 0
        For i = 0 To ii2
            If iFlg(i) = 1 Then

                stLineC(i + itemp) = stLineC2(i)
                dLoadWide2(i + itemp) = CInt(dLoadWide(i))
                iLine2(i + itemp) = iLine(i)

                ' The bridge runs from the adjusted end of segment i to the adjusted start of the
                ' next segment. After the last segment, the next one wraps to segment 0.
                If i <> ii2 Then
                    stLineC(i + 1 + itemp).stPoint.ptX = stLineC2(i).enPoint.ptX
                    stLineC(i + 1 + itemp).stPoint.ptY = stLineC2(i).enPoint.ptY
                    stLineC(i + 1 + itemp).enPoint.ptX = stLineC2(i + 1).stPoint.ptX
                    stLineC(i + 1 + itemp).enPoint.ptY = stLineC2(i + 1).stPoint.ptY
                Else
                    stLineC(i + 1 + itemp).stPoint.ptX = stLineC2(ii2).enPoint.ptX
                    stLineC(i + 1 + itemp).stPoint.ptY = stLineC2(ii2).enPoint.ptY
                    stLineC(i + 1 + itemp).enPoint.ptX = stLineC2(0).stPoint.ptX
                    stLineC(i + 1 + itemp).enPoint.ptY = stLineC2(0).stPoint.ptY
                End If

                dLoadWide2(i + 1 + itemp) = 2

                ' Only the side whose dLoadWide value is above 1 supplies the bridge's iLine. If
                ' segment i is at most 1, the next segment (or segment 0) is used; otherwise
                ' segment i's own entry is used.
                If dLoadWide(i) <= 1 Then

                    If i <> ii2 Then
                        iLine2(i + 1 + itemp) = iLine(i + 1)
                    Else
                        iLine2(i + 1 + itemp) = iLine(0)
                    End If
                Else
                    iLine2(i + 1 + itemp) = iLine(i)
                End If

                itemp = itemp + 1
            Else
                stLineC(i + itemp) = stLineC2(i)
                dLoadWide2(i + itemp) = CInt(dLoadWide(i))
                iLine2(i + itemp) = iLine(i)

            End If
        Next i

        ' After this, stLineC2 and stLineC name the same array, so a change through either name
        ' shows through the other.
        stLineC2 = stLineC

    End Sub


End Class
