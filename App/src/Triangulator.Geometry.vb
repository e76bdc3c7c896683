' Intersects two lines, each given by two end points passed ByRef. TestSegmentIntersection finds
' where segment 3–4 meets the line through points 1 and 2 and uses found to report whether the
' point falls in the accepted ranges. SolveCircleIntersection intersects two unbounded lines,
' either of which may first be shifted sideways, and sets failed on near-parallel input. Both
' treat a determinant no larger than Tolerance times the largest direction component as parallel.
Partial Friend Class Triangulator

    Public Sub TestSegmentIntersection(ByRef mode As Int32, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double, ByRef x4 As Double, ByRef y4 As Double, ByRef xCross As Double, ByRef yCross As Double, ByRef found As Boolean)

        Dim t As Double
        Dim dy1 As Double
        Dim dx1 As Double
        Dim det As Double
        Dim dx2 As Double
        Dim dy2 As Double
        Dim limit As Double

        found = False

        dx1 = x2 - x1
        dy1 = y2 - y1
        dx2 = x4 - x3
        dy2 = y4 - y3

        limit = Tolerance * MaxOf4(Math.Abs(dx1), Math.Abs(dy1), Math.Abs(dx2), Math.Abs(dy2))

        det = dy1 * dx2 - dx1 * dy2

        If (Math.Abs(det) <= limit) Then Return

        ' t locates the crossing along segment 3–4, with 0 at point 3 and 1 at point 4. For
        ' example, (0,0)-(2,0) against (1,-1)-(1,1) gives det = -4, t = 0.5 and a crossing at
        ' (1,0).
        t = (dy1 * (x1 - x3) - dx1 * (y1 - y3)) / det

        If (Not (t < (-Tolerance) Or t > (1 + Tolerance))) Then

            xCross = (x3 + (t * dx2))
            yCross = (y3 + (t * dy2))

            ' t is recomputed along segment 1–2 by dividing by the larger of dx1 and dy1. xCross
            ' and yCross are already written even if found stays False.
            If (Math.Abs(dx1) >= Math.Abs(dy1)) Then
                t = (xCross - x1) / dx1
            Else
                t = (yCross - y1) / dy1
            End If

            ' Mode 0 needs the crossing within both segments, while any other mode accepts any
            ' point from point 1 onward toward point 2.
            If (mode = 0) Then

                'inside (or almost)
                If (t >= (-Tolerance) And t <= (1 + Tolerance)) Then
                    found = True
                    Return
                End If

            ElseIf (t >= (-Tolerance)) Then

                found = True

            End If

        End If

    End Sub

    Public Sub SolveCircleIntersection(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x3 As Double, ByRef y3 As Double, ByRef x4 As Double, ByRef y4 As Double, ByRef offset1 As Double, ByRef offset2 As Double, ByRef xCross As Double, ByRef yCross As Double, ByRef failed As Boolean)

        Dim det As Double
        Dim c1 As Double
        Dim a2 As Double
        Dim a1 As Double
        Dim b1 As Double
        Dim b2 As Double
        Dim c2 As Double
        Dim limit As Double

        failed = True

        a1 = y2 - y1
        b1 = x1 - x2
        a2 = y4 - y3
        b2 = x3 - x4

        limit = Tolerance * MaxOf4(Math.Abs(a1), Math.Abs(b1), Math.Abs(a2), Math.Abs(b2))

        det = a1 * b2 - a2 * b1

        If (Math.Abs(det) <= limit) Then Return

        c1 = (x1 * a1) + (y1 * b1)

        ' A nonzero offset moves the line parallel to itself by that distance, with positive
        ' values moving it to the left of the direction from point 1 to point 2.
        If (offset1 <> 0.0R) Then

            c1 = c1 - (offset1 * Math.Sqrt(a1 ^ 2 + b1 ^ 2))

        End If

        c2 = (x3 * a2) + (y3 * b2)

        If (offset2 <> 0.0R) Then c2 = (c2 - (offset2 * Math.Sqrt(a2 ^ 2 + b2 ^ 2)))

        ' This is Cramer's rule on a x + b y = c. On the early return xCross and yCross are left
        ' unchanged.
        xCross = ((c1 * b2) - (c2 * b1)) / det
        yCross = ((c2 * a1) - (c1 * a2)) / det

        failed = False

    End Sub

    ''' <summary>
    ''' Like Math.Atan2, it takes y before x and returns radians from -π to π.
    ''' </summary>
    Private Function Angle(ByVal y As Double, ByVal x As Double) As Double
        Return (Math.Atan2(y, x))
    End Function

End Class
