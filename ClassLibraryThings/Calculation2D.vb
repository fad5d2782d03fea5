Imports System.Collections.Generic
Imports System.Math

''' <summary>
''' 2D geometry for the program. Units are mm with Y pointing up. Angles are radians in [0, 2π),
''' counter-clockwise from +X. Left is the counter-clockwise normal (-uy, ux), right the clockwise
''' normal (uy, -ux). A site has its interior on the right of its lines. An all-zero result means
''' "no point"; degenerate input (zero length, parallel) never throws and never returns Nothing.
''' Arc members take coordinates rebased so that the first arc's centre is the origin.
''' </summary>
Public Class Calculation2D

    Public Structure VectorC
        Public amtX As Double
        Public amtY As Double
    End Structure

    Public Structure PointC
        Public ptX As Double
        Public ptY As Double
    End Structure

    ''' <summary>
    ''' Polygon edge i runs from (BoundX1(i), BoundY1(i)) to (BoundX2(i), BoundY2(i)). Sized by
    ''' LineBoundary, read by JdgPntInPoly and ChckLine.
    ''' </summary>
    Public Shared BoundX1() As Double
    Public Shared BoundY1() As Double
    Public Shared BoundX2() As Double
    Public Shared BoundY2() As Double

    ''' <summary>
    ''' Offset distance ChckLine uses.
    ''' </summary>
    Public Property LengthDft As Double

    ' Length tolerance (mm), the sine under which two lines count as parallel, angle tolerance.
    Private Const LenTol As Double = 0.001
    Private Const ParTol As Double = 0.0000000001
    Private Const AngTol As Double = 0.000001
    Private Const TwoPI As Double = PI * 2

    ''' <summary>
    ''' Allocates the four Bound arrays with upper index n.
    ''' </summary>
    Public Shared Sub LineBoundary(n As Integer)
        ReDim BoundX1(n)
        ReDim BoundY1(n)
        ReDim BoundX2(n)
        ReDim BoundY2(n)
    End Sub

    '' ------------------------------------------------------------------ vectors and points

    ''' <summary>
    ''' p2 - p1.
    ''' </summary>
    Public Function AxisToVectorC(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As VectorC
        Dim v As VectorC
        v.amtX = x2 - x1
        v.amtY = y2 - y1
        Return v
    End Function

    ''' <summary>
    ''' v / |v|; the zero vector stays (0, 0).
    ''' </summary>
    Public Function VectorToUnitC(v As VectorC) As VectorC
        Dim r As VectorC
        Dim l As Double = Sqrt(v.amtX * v.amtX + v.amtY * v.amtY)
        If l > 0 Then
            r.amtX = v.amtX / l
            r.amtY = v.amtY / l
        End If
        Return r
    End Function

    ''' <summary>
    ''' Unit vector from p1 to p2; (0, 0) when the points are equal.
    ''' </summary>
    Public Function AxisToUnitC(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As VectorC
        Return VectorToUnitC(AxisToVectorC(x1, y1, x2, y2))
    End Function

    ''' <summary>
    ''' Left (counter-clockwise) normal (-Y, X).
    ''' </summary>
    Public Function NormalVectorLC(v As VectorC) As VectorC
        Dim r As VectorC
        r.amtX = 0.0 - v.amtY
        r.amtY = v.amtX
        Return r
    End Function

    ''' <summary>
    ''' Right (clockwise) normal (Y, -X).
    ''' </summary>
    Public Function NormalVectorRC(v As VectorC) As VectorC
        Dim r As VectorC
        r.amtX = v.amtY
        r.amtY = 0.0 - v.amtX
        Return r
    End Function

    ''' <summary>
    ''' Crossing of the infinite lines p1-p2 and p3-p4; (0, 0) when parallel.
    ''' </summary>
    Public Function LineIntSecC(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As PointC
        Dim p As PointC
        Dim t, u As Double
        If Crossing(x1, y1, x2, y2, x3, y3, x4, y4, t, u) Then
            p.ptX = x1 + t * (x2 - x1)
            p.ptY = y1 + t * (y2 - y1)
        End If
        Return p
    End Function

    ''' <summary>
    ''' Foot of the perpendicular from (px, py) on the infinite line p1-p2 (not clamped).
    ''' </summary>
    Public Function NormalPntToSegLineC(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As PointC
        Dim p As PointC
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim l2 As Double = dx * dx + dy * dy
        Dim t As Double = 0
        If l2 > 0 Then t = ((px - x1) * dx + (py - y1) * dy) / l2
        p.ptX = x1 + t * dx
        p.ptY = y1 + t * dy
        Return p
    End Function

    '' ------------------------------------------------------------------ Double() results

    ''' <summary>
    ''' Crossing of the infinite lines p1-p2 and p3-p4 as {X, Y, X, Y}: the first pair ends the
    ''' earlier segment, the second starts the later one. Parallel lines give {0, 0, 0, 0}.
    ''' </summary>
    Public Function LineIntSec(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Double()
        Dim p As PointC = LineIntSecC(x1, y1, x2, y2, x3, y3, x4, y4)
        Return New Double() {p.ptX, p.ptY, p.ptX, p.ptY}
    End Function

    ''' <summary>
    ''' Crossing of the infinite lines through two neighbouring offset edges, {X, Y, X, Y}.
    ''' </summary>
    Public Function LineIntSecL(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Double()
        Return LineIntSec(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    ''' <summary>
    ''' Foot of the perpendicular from (px, py) on the infinite line p1-p2, {X, Y, X, Y}.
    ''' </summary>
    Public Function NormalPntToSegLine(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double()
        Dim p As PointC = NormalPntToSegLineC(px, py, x1, y1, x2, y2)
        Return New Double() {p.ptX, p.ptY, p.ptX, p.ptY}
    End Function

    ''' <summary>
    ''' The segment moved by d to its left: {start X, start Y, end X, end Y}. A zero-length
    ''' segment is not moved.
    ''' </summary>
    Public Function VecParaMoveLeft(x1 As Double, y1 As Double, x2 As Double, y2 As Double, d As Double) As Double()
        Dim n As VectorC = NormalVectorLC(AxisToUnitC(x1, y1, x2, y2))
        Return New Double() {x1 + n.amtX * d, y1 + n.amtY * d, x2 + n.amtX * d, y2 + n.amtY * d}
    End Function

    ''' <summary>
    ''' The segment moved by d to its right: {start X, start Y, end X, end Y}.
    ''' </summary>
    Public Function VecParaMoveRight(x1 As Double, y1 As Double, x2 As Double, y2 As Double, d As Double) As Double()
        Dim n As VectorC = NormalVectorRC(AxisToUnitC(x1, y1, x2, y2))
        Return New Double() {x1 + n.amtX * d, y1 + n.amtY * d, x2 + n.amtX * d, y2 + n.amtY * d}
    End Function

    ''' <summary>
    ''' Where the segment s1-s2 meets the minor arc of radius r about the origin from (asx, asy)
    ''' to (aex, aey), as {X, Y, X, Y}. If two points qualify, the one nearer the arc start is
    ''' taken. {0, 0, 0, 0} when there is none.
    ''' </summary>
    Public Function ArcSegIntSec(asx As Double, asy As Double, aex As Double, aey As Double, sx1 As Double, sy1 As Double, sx2 As Double, sy2 As Double, r As Double) As Double()
        Dim res As Double() = {0, 0, 0, 0}
        Dim dx As Double = sx2 - sx1
        Dim dy As Double = sy2 - sy1
        Dim a As Double = dx * dx + dy * dy
        If a = 0 Or r <= 0 Then Return res

        ' Foot of the centre on the line, then the half chord in segment parameter units.
        Dim t0 As Double = -(sx1 * dx + sy1 * dy) / a
        Dim fx As Double = sx1 + t0 * dx
        Dim fy As Double = sy1 + t0 * dy
        Dim h2 As Double = r * r - (fx * fx + fy * fy)
        If h2 < -2 * r * LenTol Then Return res
        Dim half As Double = Sqrt(Max(h2, 0) / a)
        Dim eT As Double = LenTol / Sqrt(a)

        Dim best As Double = -1
        For Each tt As Double In New Double() {t0 - half, t0 + half}
            If tt >= -eT And tt <= 1 + eT Then
                Dim t As Double = Max(0, Min(1, tt))
                Dim px As Double = sx1 + t * dx
                Dim py As Double = sy1 + t * dy
                Dim pos As Double = ArcPos(px, py, 0, 0, asx, asy, aex, aey)
                If pos >= 0 And (best < 0 Or pos < best) Then
                    best = pos
                    res = New Double() {px, py, px, py}
                End If
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Where arc 1 (radius r1 about the origin, from a1s to a1e) meets arc 2 (radius r2 about
    ''' (c2x, c2y), from a2s to a2e), both taken as minor arcs, as {X, Y, X, Y}. If both circle
    ''' crossings lie on both arcs, the one nearer the start of arc 1 is taken. Zeros when none.
    ''' </summary>
    Public Function ArcIntSec(a1sx As Double, a1sy As Double, a1ex As Double, a1ey As Double, a2sx As Double, a2sy As Double, a2ex As Double, a2ey As Double, r1 As Double, r2 As Double, c2x As Double, c2y As Double) As Double()
        Dim res As Double() = {0, 0, 0, 0}
        Dim pts As Double() = CirclePoints(r1, r2, c2x, c2y)
        If pts Is Nothing Then Return res
        Dim best As Double = -1
        For k As Integer = 0 To 2 Step 2
            Dim pos1 As Double = ArcPos(pts(k), pts(k + 1), 0, 0, a1sx, a1sy, a1ex, a1ey)
            Dim pos2 As Double = ArcPos(pts(k), pts(k + 1), c2x, c2y, a2sx, a2sy, a2ex, a2ey)
            If pos1 >= 0 And pos2 >= 0 And (best < 0 Or pos1 < best) Then
                best = pos1
                res = New Double() {pts(k), pts(k + 1), pts(k), pts(k + 1)}
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Both crossings of circle (origin, r1) and circle ((c2x, c2y), r2) as {P1x, P1y, P2x, P2y};
    ''' a point on arc 1 (a1s to a1e) comes first, nearer its start first. Zeros when the circles
    ''' do not meet.
    ''' </summary>
    Public Function ArcIntSec2(a1sx As Double, a1sy As Double, a1ex As Double, a1ey As Double, a2sx As Double, a2sy As Double, a2ex As Double, a2ey As Double, r1 As Double, r2 As Double, c2x As Double, c2y As Double) As Double()
        Dim pts As Double() = CirclePoints(r1, r2, c2x, c2y)
        If pts Is Nothing Then Return New Double() {0, 0, 0, 0}
        Dim k0 As Double = ArcPos(pts(0), pts(1), 0, 0, a1sx, a1sy, a1ex, a1ey)
        Dim k1 As Double = ArcPos(pts(2), pts(3), 0, 0, a1sx, a1sy, a1ex, a1ey)
        If k0 < 0 Then k0 = 10
        If k1 < 0 Then k1 = 10
        If k1 < k0 Then Return New Double() {pts(2), pts(3), pts(0), pts(1)}
        Return pts
    End Function

    '' ------------------------------------------------------------------ angles and distances

    ''' <summary>
    ''' Direction of p1 -> p2 in radians, [0, 2π), counter-clockwise from +X; 0 for equal points.
    ''' </summary>
    Public Function SegAngfrmOrgn(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
        Dim a As Double = Atan2(y2 - y1, x2 - x1)
        If a < 0 Then a = a + TwoPI
        If a >= TwoPI Then a = 0
        Return a
    End Function

    ''' <summary>
    ''' Angle on the right-hand side where p1->p2 turns into p3->p4, in (0, 2π]: straight on = π,
    ''' a right turn below π, a left turn above π, a full reversal 2π.
    ''' </summary>
    Public Function SegAngle(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Double
        Dim kkap As Double = SegAngfrmOrgn(x1, y1, x2, y2) + PI
        If kkap > TwoPI Then kkap = kkap - TwoPI
        Dim a As Double = SegAngfrmOrgn(x3, y3, x4, y4) - kkap
        If a <= 0 Then a = a + TwoPI
        If a <= 0 Then a = a + TwoPI
        Return a
    End Function

    Public Function RadToDeg(r As Double) As Double
        Return r * 180.0 / PI
    End Function

    Public Function DegToRad(d As Double) As Double
        Return d * PI / 180.0
    End Function

    ''' <summary>
    ''' Distance from (px, py) to the infinite line p1-p2 (to p1 when p1 = p2).
    ''' </summary>
    Public Function LineSegDst(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim l As Double = Sqrt(dx * dx + dy * dy)
        If l = 0 Then Return Sqrt((px - x1) ^ 2 + (py - y1) ^ 2)
        Return Abs((px - x1) * dy - (py - y1) * dx) / l
    End Function

    '' ------------------------------------------------------------------ judgements

    ''' <summary>
    ''' True when segment A (p1-p2) and segment B (p3-p4) properly cross. Touching at an end,
    ''' parallel and collinear segments give False.
    ''' </summary>
    Public Function JdgLineIntSec(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        Dim d1 As Integer = Sign((x4 - x3) * (y1 - y3) - (y4 - y3) * (x1 - x3))
        Dim d2 As Integer = Sign((x4 - x3) * (y2 - y3) - (y4 - y3) * (x2 - x3))
        Dim d3 As Integer = Sign((x2 - x1) * (y3 - y1) - (y2 - y1) * (x3 - x1))
        Dim d4 As Integer = Sign((x2 - x1) * (y4 - y1) - (y2 - y1) * (x4 - x1))
        Return d1 * d2 < 0 And d3 * d4 < 0
    End Function

    ''' <summary>
    ''' True when the closed segments A and B meet, ends included (within 0.001). Parallel
    ''' segments give False.
    ''' </summary>
    Public Function JdgLineIntSec2(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        Dim t, u As Double
        If Not Crossing(x1, y1, x2, y2, x3, y3, x4, y4, t, u) Then Return False
        Dim e1 As Double = LenTol / Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        Dim e2 As Double = LenTol / Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
        Return t >= -e1 And t <= 1 + e1 And u >= -e2 And u <= 1 + e2
    End Function

    ''' <summary>
    ''' True when A and B meet in a single point, so that LineIntSec gives a usable crossing;
    ''' False for parallel or collinear segments.
    ''' </summary>
    Public Function JdgLineIntSecS(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        Return JdgLineIntSec2(x1, y1, x2, y2, x3, y3, x4, y4)
    End Function

    ''' <summary>
    ''' True when (px, py) lies on the closed segment p1-p2 within 0.001.
    ''' </summary>
    Public Function JdgLineSegPoint(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Boolean
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim l As Double = Sqrt(dx * dx + dy * dy)
        If l = 0 Then Return Sqrt((px - x1) ^ 2 + (py - y1) ^ 2) <= LenTol
        Dim along As Double = ((px - x1) * dx + (py - y1) * dy) / l
        Dim across As Double = ((px - x1) * dy - (py - y1) * dx) / l
        Return Abs(across) <= LenTol And along >= -LenTol And along <= l + LenTol
    End Function

    ''' <summary>
    ''' As JdgLineSegPoint (used by the merge of collinear pieces).
    ''' </summary>
    Public Function JdgLineSegPointL(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Boolean
        Return JdgLineSegPoint(px, py, x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' As JdgLineSegPoint (a polygon vertex on a connector; the caller excludes its own end).
    ''' </summary>
    Public Function JdgLineSegPointN(px As Double, py As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Boolean
        Return JdgLineSegPoint(px, py, x1, y1, x2, y2)
    End Function

    ''' <summary>
    ''' True when A and B lie on one line (within 0.001) and share at least one point (overlap
    ''' or touch). Segments that only share a vertex at an angle give False.
    ''' </summary>
    Public Function JdgLineIncruding(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        ' The longer segment is the reference line; the shorter one's ends are measured on it.
        If (x2 - x1) ^ 2 + (y2 - y1) ^ 2 < (x4 - x3) ^ 2 + (y4 - y3) ^ 2 Then
            Return JdgLineIncruding(x3, y3, x4, y4, x1, y1, x2, y2)
        End If
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim l As Double = Sqrt(dx * dx + dy * dy)
        If l < LenTol Then Return Sqrt((x3 - x1) ^ 2 + (y3 - y1) ^ 2) <= LenTol
        Dim h3 As Double = ((x3 - x1) * dy - (y3 - y1) * dx) / l
        Dim h4 As Double = ((x4 - x1) * dy - (y4 - y1) * dx) / l
        If Abs(h3) > LenTol Or Abs(h4) > LenTol Then Return False
        Dim s3 As Double = ((x3 - x1) * dx + (y3 - y1) * dy) / l
        Dim s4 As Double = ((x4 - x1) * dx + (y4 - y1) * dy) / l
        Return Max(s3, s4) >= -LenTol And Min(s3, s4) <= l + LenTol
    End Function

    ''' <summary>
    ''' True when segment B (p3-p4), run on from p3 through p4 and beyond its end, meets the closed
    ''' segment A (p1-p2). A crossing within B counts as well; parallel segments give False.
    ''' </summary>
    Public Function JdgLineExtendEnd(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double) As Boolean
        Dim t, u As Double
        If Not Crossing(x1, y1, x2, y2, x3, y3, x4, y4, t, u) Then Return False
        Dim e1 As Double = LenTol / Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        Dim e2 As Double = LenTol / Sqrt((x4 - x3) ^ 2 + (y4 - y3) ^ 2)
        Return t >= -e1 And t <= 1 + e1 And u >= -e2
    End Function

    ''' <summary>
    ''' True when (x, y) lies inside the polygon of the Bound arrays, or on one of its edges.
    ''' </summary>
    Public Function JdgPntInPoly(x As Double, y As Double) As Boolean
        If BoundX1 Is Nothing Then Return False
        Dim n As Integer = UBound(BoundX1)
        For i As Integer = 0 To n
            If JdgLineSegPoint(x, y, BoundX1(i), BoundY1(i), BoundX2(i), BoundY2(i)) Then Return True
        Next
        ' Crossings of the ray towards +X; each edge counts its lower end only.
        Dim inside As Boolean = False
        For i As Integer = 0 To n
            If (BoundY1(i) > y) <> (BoundY2(i) > y) Then
                Dim xc As Double = BoundX1(i) + (y - BoundY1(i)) * (BoundX2(i) - BoundX1(i)) / (BoundY2(i) - BoundY1(i))
                If xc > x Then inside = Not inside
            End If
        Next
        Return inside
    End Function

    ''' <summary>
    ''' True when two angles (radians) are the same within 0.000001, compared modulo 2π.
    ''' </summary>
    Public Function JdgSameAngle(a As Double, b As Double) As Boolean
        Dim d As Double = Abs(a - b) Mod TwoPI
        Return d < AngTol Or TwoPI - d < AngTol
    End Function

    ''' <summary>
    ''' ラインの重複チェック: the library form of ChckWork.ChckLine over the Bound arrays. Collinear
    ''' neighbouring pieces are merged, every edge is moved right by LengthDft and neighbours are
    ''' joined at their crossing. True when the moved outline keeps the orientation of the original
    ''' and 0 &lt; its area &lt; the original area, i.e. a closed chain with its interior on the right
    ''' that shrinks when offset.
    ''' </summary>
    Public Function ChckLine() As Boolean
        If BoundX1 Is Nothing Then Return False

        ' Pieces {sx, sy, ex, ey}; zero-length ones (collapsed segments) are left out.
        Dim pcs As New List(Of Double())
        For i As Integer = 0 To UBound(BoundX1)
            If Abs(BoundX2(i) - BoundX1(i)) >= LenTol Or Abs(BoundY2(i) - BoundY1(i)) >= LenTol Then
                pcs.Add(New Double() {BoundX1(i), BoundY1(i), BoundX2(i), BoundY2(i)})
            End If
        Next

        ' Merge piece i with the next one (wrapping round) while i's end lies on it and its start
        ' lies on i; repeat until nothing changes.
        Dim merged As Boolean = True
        Do While merged And pcs.Count > 1
            merged = False
            For i As Integer = 0 To pcs.Count - 1
                Dim j As Integer = (i + 1) Mod pcs.Count
                Dim a As Double() = pcs(i)
                Dim b As Double() = pcs(j)
                If JdgLineIncruding(a(0), a(1), a(2), a(3), b(0), b(1), b(2), b(3)) _
                    AndAlso JdgLineSegPointL(a(2), a(3), b(0), b(1), b(2), b(3)) _
                    AndAlso JdgLineSegPointL(b(0), b(1), a(0), a(1), a(2), a(3)) Then
                    Dim m As Double() = {a(0), a(1), b(2), b(3)}
                    pcs(i) = m
                    pcs.RemoveAt(j)
                    If Abs(m(2) - m(0)) < LenTol And Abs(m(3) - m(1)) < LenTol Then pcs.Remove(m)
                    merged = True
                    Exit For
                End If
            Next
        Loop

        Dim n As Integer = pcs.Count
        If n < 3 Then Return False

        ' Offset edges; vertex k joins offset k to offset k + 1.
        Dim ofs(n - 1)() As Double
        For k As Integer = 0 To n - 1
            ofs(k) = VecParaMoveRight(pcs(k)(0), pcs(k)(1), pcs(k)(2), pcs(k)(3), LengthDft)
        Next
        Dim vx(n - 1), vy(n - 1) As Double
        For k As Integer = 0 To n - 1
            Dim a As Double() = ofs(k)
            Dim b As Double() = ofs((k + 1) Mod n)
            Dim t, u As Double
            If Abs(a(2) - b(0)) < LenTol And Abs(a(3) - b(1)) < LenTol Then
                vx(k) = a(2)
                vy(k) = a(3)
            ElseIf Crossing(a(0), a(1), a(2), a(3), b(0), b(1), b(2), b(3), t, u) Then
                vx(k) = a(0) + t * (a(2) - a(0))
                vy(k) = a(1) + t * (a(3) - a(1))
            Else
                ' Parallel neighbours that do not meet (a fold back): the middle of the gap.
                vx(k) = (a(2) + b(0)) / 2
                vy(k) = (a(3) + b(1)) / 2
            End If
        Next

        ' Shoelace areas (signed; negative for a clockwise outline).
        Dim orgArea As Double = 0
        Dim ofsArea As Double = 0
        For k As Integer = 0 To n - 1
            Dim k2 As Integer = (k + 1) Mod n
            orgArea = orgArea + (pcs(k)(0) * pcs(k2)(1) - pcs(k2)(0) * pcs(k)(1)) / 2
            ofsArea = ofsArea + (vx(k) * vy(k2) - vx(k2) * vy(k)) / 2
        Next

        Return orgArea <> 0 AndAlso ofsArea * Sign(orgArea) > 0 AndAlso Abs(ofsArea) < Abs(orgArea)
    End Function

    '' ------------------------------------------------------------------ private helpers

    ''' <summary>
    ''' Crossing of the infinite lines p1-p2 and p3-p4 at p1 + t (p2 - p1) = p3 + u (p4 - p3).
    ''' False when either segment has zero length or the lines are parallel.
    ''' </summary>
    Private Shared Function Crossing(x1 As Double, y1 As Double, x2 As Double, y2 As Double, x3 As Double, y3 As Double, x4 As Double, y4 As Double, ByRef t As Double, ByRef u As Double) As Boolean
        Dim dx1 As Double = x2 - x1
        Dim dy1 As Double = y2 - y1
        Dim dx2 As Double = x4 - x3
        Dim dy2 As Double = y4 - y3
        Dim den As Double = dx1 * dy2 - dy1 * dx2
        Dim l12 As Double = Sqrt(dx1 * dx1 + dy1 * dy1) * Sqrt(dx2 * dx2 + dy2 * dy2)
        If l12 = 0 OrElse Abs(den) <= ParTol * l12 Then Return False
        t = ((x3 - x1) * dy2 - (y3 - y1) * dx2) / den
        u = ((x3 - x1) * dy1 - (y3 - y1) * dx1) / den
        Return True
    End Function

    ''' <summary>
    ''' Both crossings {x1, y1, x2, y2} of circle (origin, r1) and circle ((cx, cy), r2), equal
    ''' when they touch; Nothing when they do not meet or share a centre.
    ''' </summary>
    Private Shared Function CirclePoints(r1 As Double, r2 As Double, cx As Double, cy As Double) As Double()
        Dim d As Double = Sqrt(cx * cx + cy * cy)
        If d < LenTol OrElse d > r1 + r2 + LenTol OrElse d < Abs(r1 - r2) - LenTol Then Return Nothing
        Dim a As Double = (r1 * r1 - r2 * r2 + d * d) / (2 * d)
        Dim h As Double = Sqrt(Max(0, r1 * r1 - a * a))
        Dim mx As Double = a * cx / d
        Dim my As Double = a * cy / d
        Return New Double() {mx - h * cy / d, my + h * cx / d, mx + h * cy / d, my - h * cx / d}
    End Function

    ''' <summary>
    ''' How far (radians) the point lies along the minor arc about (cx, cy) from (sx, sy) to
    ''' (ex, ey), measured from the arc start; -1 when it lies outside the arc.
    ''' </summary>
    Private Function ArcPos(px As Double, py As Double, cx As Double, cy As Double, sx As Double, sy As Double, ex As Double, ey As Double) As Double
        Dim st As Double = SegAngfrmOrgn(cx, cy, sx, sy)
        Dim sw As Double = SegAngfrmOrgn(cx, cy, ex, ey) - st
        If sw < 0 Then sw = sw + TwoPI
        Dim o As Double = SegAngfrmOrgn(cx, cy, px, py) - st
        If o < 0 Then o = o + TwoPI
        If sw > PI Then
            ' The minor arc runs clockwise from the start.
            sw = TwoPI - sw
            o = TwoPI - o
            If o >= TwoPI Then o = 0
        End If
        If o <= sw + AngTol Then Return o
        If o >= TwoPI - AngTol Then Return 0
        Return -1
    End Function

End Class
