' Traces a boundary polyline around a centre point and rebuilds an output chain in place, at the
' front of the same coordinate and index arrays, addressed through base offsets. TraceHull seeds
' shared state (centre, Cursor, OutputCount, LowerBound, EndsDiffer) and then runs a phase loop.
' In that loop MergeForward (phase 1) and MergeBackward (phase 2) walk the input with Cursor and
' pass control to the other phase handlers until Phase passes 6 or ErrorCode is set. Output
' indices carry marks: adding LowerBound flags the last point of a collinear run, and a negative
' sign flags a computed crossing point; TraceHull removes the offset at the end. InsertPoint and
' TraceBoundary are separate passes over a fan of points around one centre.
Partial Friend Class Triangulator

    Public Sub TraceHull(ByRef startX As Double, ByRef startY As Double, ByRef count As Integer, ByRef xs() As Double, xBase As Integer, ByRef ys() As Double, yBase As Integer, ByRef hullCount As Integer, ByRef indices() As Integer, indexBase As Integer)
        Dim side As Integer
        Dim last As Integer
        Dim index As Integer
        ' true when the first and last points of the boundary are not the same point
        EndsDiffer = xs(0 + xBase) <> xs(count + 1 + xBase) Or ys(0 + yBase) <> ys(count + 1 + yBase)
        ' LowerBound starts as count and is the last input index the walk reaches, because
        ' MergeForward stops when Cursor equals it; it is also the offset used to mark output
        ' indices.
        LowerBound = count
        CentreX = startX
        CentreY = startY
        indices(0 + indexBase) = 0
        Cursor = 1
        ' For an open boundary, trailing points that ComputeCost finds collinear with the centre
        ' and the point before them are dropped by lowering LowerBound, so the walk ends at the
        ' last point that still turns.
        If EndsDiffer Then
            Do
                side = ComputeCost(xs(LowerBound - 1 + xBase), ys(LowerBound - 1 + yBase), CentreX, CentreY, xs(LowerBound + xBase), ys(LowerBound + yBase), 0.0#)
                If side <> 0 Then Exit Do
                LowerBound = LowerBound - 1
            Loop
        End If
        ' find the first point that is not on the line through the start point
        Do
            side = ComputeCost(xs(Cursor + xBase), ys(Cursor + yBase), CentreX, CentreY, xs(0 + xBase), ys(0 + yBase), 0.0#)
            If side <> 0 Then Exit Do
            Cursor = Cursor + 1
        Loop
        ' The scan above stops only on a nonzero side, so a -1 starts the forward merge with the
        ' first turning point already in the output, and a 1 goes to phase 3 with an empty output.
        If side = -1 Then
            Phase = 1
            ' When point 1 already turns, point 0 stays as output 0 and point 1 becomes output 1.
            If Cursor = 1 Then
                OutputCount = 1
                indices(1 + indexBase) = Cursor
            ElseIf EndsDiffer Then
                OutputCount = 1
                xs(0 + xBase) = xs(Cursor - 1 + xBase)
                ys(0 + yBase) = ys(Cursor - 1 + yBase)
                indices(0 + indexBase) = Cursor - 1
                xs(1 + xBase) = xs(Cursor + xBase)
                ys(1 + yBase) = ys(Cursor + yBase)
                indices(1 + indexBase) = Cursor
            Else
                ' For a closed boundary point 0 is kept, and the last collinear point is added
                ' with LowerBound added to its index, the same mark MergeForward uses; with
                ' LowerBound 10 and Cursor 4 it stores 13, which becomes 3 at the end.
                OutputCount = 2
                xs(1 + xBase) = xs(Cursor - 1 + xBase)
                ys(1 + yBase) = ys(Cursor - 1 + yBase)
                indices(1 + indexBase) = Cursor - 1 + LowerBound
                xs(2 + xBase) = xs(Cursor + xBase)
                ys(2 + yBase) = ys(Cursor + yBase)
                indices(2 + indexBase) = Cursor
            End If
        Else
            Phase = 3
            OutputCount = 0
            ' An open boundary with a collinear lead-in also moves slot 0 to the last collinear
            ' point, as in the -1 case.
            If EndsDiffer And Cursor > 1 Then
                xs(0 + xBase) = xs(Cursor - 1 + xBase)
                ys(0 + yBase) = ys(Cursor - 1 + yBase)
                indices(0 + indexBase) = Cursor - 1
            End If
        End If
        ' process the edges
        Do
            ' Each handler moves Cursor and OutputCount and sets Phase to the next handler; the
            ' loop ends once Phase exceeds 6, which MergeForward does by setting 7.
            If Phase = 1 Then
                MergeForward(xs, xBase, ys, yBase, indices, indexBase)
            ElseIf Phase = 2 Then
                MergeBackward(xs, xBase, ys, yBase, indices, indexBase)
            ElseIf Phase = 3 Then
                InsertVertex(xs, xBase, ys, yBase, indices, indexBase)
            ElseIf Phase = 4 Then
                TraceBoundary(xs, xBase, ys, yBase, indices, indexBase)
            ElseIf Phase = 5 Then
                AdvanceFrontEdge(xs, xBase, ys, yBase, indices, indexBase)
            Else
                FinishTriangle(xs, xBase, ys, yBase, indices, indexBase)
            End If
            ' On failure the partial count is returned and the normalising pass below is skipped,
            ' so index marks stay in place.
            If ErrorCode <> 0 Then
                hullCount = OutputCount
                Exit Sub
            End If
        Loop While Phase <= 6
        ' bring the point indices back into the range of the point set
        last = OutputCount
        For index = 1 To last
            ' Positive marks above LowerBound lose the offset and negative marks below -LowerBound
            ' gain it, so the sign that flags a crossing point survives: with LowerBound 10, 13
            ' becomes 3, -13 becomes -3 and -4 is left unchanged.
            If indices(index + indexBase) > LowerBound Then
                indices(index + indexBase) = indices(index + indexBase) - LowerBound
            ElseIf indices(index + indexBase) < 0 - LowerBound Then
                indices(index + indexBase) = indices(index + indexBase) + LowerBound
            End If
        Next index
        hullCount = OutputCount
    End Sub

    ''' <summary>
    ''' Rebuilds edge points around (pointX, pointY) as a fan ordered by angle from slot 0. Points
    ''' within Tolerance in angle are merged, and points are inserted on edges whose angular gap
    ''' reaches twice spacing; xs, ys and angles are addressed one below their base, but indices at
    ''' its base.
    ''' </summary>
    Public Sub InsertPoint(ByRef spacing As Double, ByRef pointX As Double, ByRef pointY As Double, ByRef lastIndex As Integer, ByRef xs() As Double, xBase As Integer, ByRef ys() As Double, yBase As Integer, ByRef indices() As Integer, indexBase As Integer, ByRef lastEdge As Integer, ByRef resultCount As Integer, ByRef angles() As Double, angleBase As Integer)
        Dim pointIndex As Integer
        Dim radius As Double
        Dim stepY As Double
        Dim cosine As Double
        Dim stepX As Double
        Dim cross As Double
        Dim sine As Double
        Dim steps As Integer
        Dim index As Integer
        Dim divisions As Integer
        Dim last As Integer
        Dim gap As Double
        Dim previousAngle As Double
        Dim baseAngle As Double
        Dim currentAngle As Double
        Dim direction As Double
        ' Subdivision starts only at twice spacing, so Int(gap / spacing) below is at least 2 and
        ' inserts at least one point.
        Dim wideGap As Double = 2.0# * spacing
        Cursor = lastEdge + 1
        last = lastEdge
        ' update the hull edges
        For index = lastIndex To 0 Step -1
            ' Copying from lastIndex down moves entries 0..lastIndex to end at lastEdge without
            ' overwriting a source before it is read when the target lies after it; with lastIndex
            ' 3 and lastEdge 8, entries 0..3 land in 5..8 and Cursor ends at 5.
            Cursor = Cursor - 1
            xs(Cursor + xBase - 1) = xs(index + xBase - 1)
            ys(Cursor + yBase - 1) = ys(index + yBase - 1)
            indices(Cursor + indexBase) = indices(index + indexBase)
        Next index
        ' If the first copied edge gives ComputeCost at least 0, its start is skipped and slot 0
        ' takes the next point; otherwise slot 0 still holds the first copied point, so in either
        ' case slot 0 is the zero-angle reference.
        If ComputeCost(xs(Cursor + 1 + xBase - 1), ys(Cursor + 1 + yBase - 1), pointX, pointY, xs(Cursor + xBase - 1), ys(Cursor + yBase - 1), 0.0#) >= 0 Then
            Cursor = Cursor + 1
            xs(0 + xBase - 1) = xs(Cursor + xBase - 1)
            ys(0 + yBase - 1) = ys(Cursor + yBase - 1)
            indices(0 + indexBase) = indices(Cursor + indexBase)
        End If
        ' Likewise the final point is dropped when the last edge gives ComputeCost at most 0.
        If ComputeCost(xs(last - 1 + xBase - 1), ys(last - 1 + yBase - 1), pointX, pointY, xs(last + xBase - 1), ys(last + yBase - 1), 0.0#) <= 0 Then
            last = last - 1
        End If
        ' Later angles come from VertexAngle between slot 0 and the current point, relative to
        ' this direction, so angles(0) is 0.
        baseAngle = Angle(ys(0 + yBase - 1) - pointY, xs(0 + xBase - 1) - pointX)
        currentAngle = 0.0#
        angles(0 + angleBase - 1) = 0.0#
        OutputCount = 0
        Cursor = Cursor + 1
        Do
            previousAngle = currentAngle
            currentAngle = VertexAngle(xs(Cursor + xBase - 1), ys(Cursor + yBase - 1), pointX, pointY, xs(0 + xBase - 1), ys(0 + yBase - 1))
            gap = currentAngle - previousAngle
            ' A point within Tolerance of the previous angle adds no entry; it replaces the
            ' current output entry only when it is nearer the centre point than the input point
            ' before it, by squared distance.
            If gap <= Tolerance Then
                If (xs(Cursor + xBase - 1) - pointX) ^ 2.0# + (ys(Cursor + yBase - 1) - pointY) ^ 2.0# - ((xs(Cursor - 1 + xBase - 1) - pointX) ^ 2.0# + (ys(Cursor - 1 + yBase - 1) - pointY) ^ 2.0#) < 0.0# Then
                    xs(OutputCount + xBase - 1) = xs(Cursor + xBase - 1)
                    ys(OutputCount + yBase - 1) = ys(Cursor + yBase - 1)
                    indices(OutputCount + indexBase) = indices(Cursor + indexBase)
                    angles(OutputCount + angleBase - 1) = currentAngle
                End If
            Else
                If gap >= wideGap Then
                    ' subdivide the wide gap
                    divisions = CInt(Int(gap / spacing))
                    ' Inserted points carry the negated absolute index of the edge's end point.
                    pointIndex = 0 - Math.Abs(indices(Cursor + indexBase))
                    gap = gap / divisions
                    stepX = xs(Cursor + xBase - 1) - xs(Cursor - 1 + xBase - 1)
                    stepY = ys(Cursor + yBase - 1) - ys(Cursor - 1 + yBase - 1)
                    ' radius is where the ray from the centre point meets the line through the
                    ' edge's two points: solving (P + r*u - A) × d = 0, with u = (cos, sin), d the
                    ' edge vector and A its end point, gives r = ((A - P) × d) / (u × d), and
                    ' cross is the numerator.
                    cross = (xs(Cursor + xBase - 1) - pointX) * stepY - (ys(Cursor + yBase - 1) - pointY) * stepX
                    steps = divisions - 1
                    For index = 1 To steps
                        OutputCount = OutputCount + 1
                        angles(OutputCount + angleBase - 1) = previousAngle + index * gap
                        direction = angles(OutputCount + angleBase - 1) + baseAngle
                        cosine = Math.Cos(direction)
                        sine = Math.Sin(direction)
                        radius = cross / (stepY * cosine - stepX * sine)
                        xs(OutputCount + xBase - 1) = radius * cosine + pointX
                        ys(OutputCount + yBase - 1) = radius * sine + pointY
                        indices(OutputCount + indexBase) = pointIndex
                    Next index
                End If
                ' The end point is appended after any inserted points, so angles keep increasing
                ' along the output.
                OutputCount = OutputCount + 1
                xs(OutputCount + xBase - 1) = xs(Cursor + xBase - 1)
                ys(OutputCount + yBase - 1) = ys(Cursor + yBase - 1)
                indices(OutputCount + indexBase) = indices(Cursor + indexBase)
                angles(OutputCount + angleBase - 1) = currentAngle
            End If
            Cursor = Cursor + 1
        Loop While Cursor <= last
        resultCount = OutputCount
    End Sub

    ''' <summary>
    ''' Walks points 1..count around the origin. indices holds a stack of points, and each centre at
    ''' top + 1 is the circumcentre of the origin with stack entries top and top + 1. The stack pops
    ''' when a new centre turns the wrong way, and lastCentre returns the final top, which is -1 if
    ''' the closing loop empties it. xs, ys and the centre arrays are addressed one below their
    ''' base.
    ''' </summary>
    Public Sub TraceBoundary(ByRef originX As Double, ByRef originY As Double, ByRef count As Integer, ByRef xs() As Double, xBase As Integer, ByRef ys() As Double, yBase As Integer, ByRef lastCentre As Integer, ByRef indices() As Integer, indexBase As Integer, ByRef centresX() As Double, centreXBase As Integer, ByRef centresY() As Double, centreYBase As Integer)
        Dim offsetX As Double
        Dim det As Double
        Dim edgeDx As Double
        Dim pointDx As Double
        Dim pointDy As Double
        Dim edgeDy As Double
        Dim edgeHalf As Double
        Dim limit As Double
        Dim offsetY As Double
        Dim previous As Integer
        Dim pointIndex As Integer = 1
        Dim top As Integer = 0
        Dim pointHalf As Double
        indices(0 + indexBase) = 0
        ' Centre 0 is the midpoint of the origin and point 0, so it is equidistant from both.
        centresX(0 + centreXBase - 1) = (originX + xs(0 + xBase - 1)) * 0.5
        centresY(0 + centreYBase - 1) = (originY + ys(0 + yBase - 1)) * 0.5
        While pointIndex <= count
            previous = indices(top + indexBase)
            pointDx = xs(pointIndex + xBase - 1) - originX
            pointDy = ys(pointIndex + yBase - 1) - originY
            edgeDx = xs(previous + xBase - 1) - originX
            edgeDy = ys(previous + yBase - 1) - originY
            ' The collinearity limit scales Tolerance by the largest coordinate difference, so the
            ' test is relative to the size of the vectors.
            limit = Tolerance * MaxOf4(Math.Abs(pointDx), Math.Abs(pointDy), Math.Abs(edgeDx), Math.Abs(edgeDy))
            det = pointDx * edgeDy - edgeDx * pointDy
            If Math.Abs(det) <= limit Then
                ' the vectors are almost collinear
                ErrorCode = 212
                Exit Sub
            End If
            pointHalf = (pointDx ^ 2.0# + pointDy ^ 2.0#) * 0.5
            edgeHalf = (edgeDx ^ 2.0# + edgeDy ^ 2.0#) * 0.5
            ' Solving c·a = |a|²/2 and c·b = |b|²/2, with a the new point and b the stack point
            ' relative to the origin, puts c equidistant from all three; origin (0,0), stack point
            ' (2,0) and new point (0,2) give det -4, both halves 2, and centre (1,1).
            offsetX = (pointHalf * edgeDy - edgeHalf * pointDy) / det
            offsetY = (edgeHalf * pointDx - pointHalf * edgeDx) / det
            centresX(top + 1 + centreXBase - 1) = offsetX + originX
            centresY(top + 1 + centreYBase - 1) = offsetY + originY
            ' A new centre on ComputeCost's positive side of the origin and the top centre pops
            ' the top entry, and the same point is retried against the entry below.
            If ComputeCost(centresX(top + 1 + centreXBase - 1), centresY(top + 1 + centreYBase - 1), originX, originY, centresX(top + centreXBase - 1), centresY(top + centreYBase - 1), 0.0#) > 0 Then
                If top > 0 Then
                    top = top - 1
                Else
                    ' At the bottom of the stack the centre is rebuilt against the line from the
                    ' origin to point 0: b is that direction turned by a right angle with a half
                    ' term of 0, so the centre lies on that line, equidistant from the origin and
                    ' the new point, which replaces the bottom entry.
                    pointDx = xs(pointIndex + xBase - 1) - originX
                    pointDy = ys(pointIndex + yBase - 1) - originY
                    edgeDx = ys(0 + yBase - 1) - originY
                    edgeDy = originX - xs(0 + xBase - 1)
                    limit = Tolerance * MaxOf4(Math.Abs(pointDx), Math.Abs(pointDy), Math.Abs(edgeDx), Math.Abs(edgeDy))
                    det = pointDx * edgeDy - edgeDx * pointDy
                    If Math.Abs(det) <= limit Then
                        ErrorCode = 212
                        Exit Sub
                    End If
                    pointHalf = (pointDx ^ 2.0# + pointDy ^ 2.0#) * 0.5
                    edgeHalf = 0.0#
                    offsetX = (pointHalf * edgeDy - edgeHalf * pointDy) / det
                    offsetY = (edgeHalf * pointDx - pointHalf * edgeDx) / det
                    centresX(top + centreXBase - 1) = offsetX + originX
                    centresY(top + centreYBase - 1) = offsetY + originY
                    indices(top + indexBase) = pointIndex
                    pointIndex = pointIndex + 1
                End If
            Else
                ' Otherwise the point is pushed, keeping the centre already stored at top + 1.
                top = top + 1
                indices(top + indexBase) = pointIndex
                pointIndex = pointIndex + 1
            End If
        End While
        Do
            ' Entries are popped while their centre lies on the negative side relative to point
            ' count, stopping at the first that does not or when the stack is empty.
            If ComputeCost(centresX(top + centreXBase - 1), centresY(top + centreYBase - 1), originX, originY, xs(count + xBase - 1), ys(count + yBase - 1), 0.0#) >= 0 Then Exit Do
            top = top - 1
        Loop While top >= 0
        lastCentre = top
    End Sub

    ''' <summary>
    ''' Phase 1 handler: appends input points while each next point is on the -1 side of the centre
    ''' and the current point. It leaves when the walk ends, when the ray to the last input point
    ''' crosses the output, or when the input turns.
    ''' </summary>
    Public Sub MergeForward(ByRef xs() As Double, xBase As Integer, ByRef ys() As Double, yBase As Integer, ByRef indices() As Integer, indexBase As Integer)
        Dim side As Integer
        Dim crossX As Double
        Dim crossY As Double
        Dim crosses As Boolean
        Do
            If Cursor = LowerBound Then
                Phase = 7
                Exit Sub
            End If
            Dim ahead As Integer
            Dim probe As Integer
            ' The crossing test runs for an open boundary, or once a closed one has more than two
            ' output points.
            If Not (Not EndsDiffer And OutputCount <= 2) Then
                TestSegmentIntersection(1, CentreX, CentreY, xs(LowerBound + xBase), ys(LowerBound + yBase), xs(OutputCount - 1 + xBase), ys(OutputCount - 1 + yBase), xs(OutputCount + xBase), ys(OutputCount + yBase), crossX, crossY, crosses)
                If crosses Then
                    Phase = 4
                    PivotX = xs(Cursor + xBase)
                    PivotY = ys(Cursor + yBase)
                    ' The crossing replaces the newest output point only when that point is on the
                    ' -1 side of the centre-to-LowerBound line, and -Cursor flags it as computed.
                    side = ComputeCost(xs(OutputCount + xBase), ys(OutputCount + yBase), CentreX, CentreY, xs(LowerBound + xBase), ys(LowerBound + yBase), 0.0#)
                    If side = -1 Then
                        xs(OutputCount + xBase) = crossX
                        ys(OutputCount + yBase) = crossY
                        indices(OutputCount + indexBase) = 0 - Cursor
                    End If
                    Exit Sub
                End If
            End If
            side = ComputeCost(xs(Cursor + 1 + xBase), ys(Cursor + 1 + yBase), CentreX, CentreY, xs(Cursor + xBase), ys(Cursor + yBase), 0.0#)
            If side = -1 Then
                Cursor = Cursor + 1
                OutputCount = OutputCount + 1
                xs(OutputCount + xBase) = xs(Cursor + xBase)
                ys(OutputCount + yBase) = ys(Cursor + yBase)
                indices(OutputCount + indexBase) = Cursor
            Else
                ahead = Cursor + 1
                ' If the next point turns to the +1 side of the newest output edge, phase 3 takes
                ' over at that point.
                If ComputeCost(xs(ahead + xBase), ys(ahead + yBase), xs(OutputCount - 1 + xBase), ys(OutputCount - 1 + yBase), xs(Cursor + xBase), ys(Cursor + yBase), 0.0#) = 1 Then
                    Phase = 3
                    Cursor = ahead
                Else
                    ' A +1 side needs no search, while a 0 side means the following points lie on
                    ' the ray through the current point and are skipped.
                    If side = 1 Then
                        probe = 1
                    Else
                        ' search for the first point that is not collinear
                        Do
                            ahead = ahead + 1
                            probe = ComputeCost(xs(ahead + xBase), ys(ahead + yBase), CentreX, CentreY, xs(Cursor + xBase), ys(Cursor + yBase), 0.0#)
                        Loop While probe = 0
                    End If
                    ' A -1 turn appends the run's last point, marked with LowerBound, and then the
                    ' turning point; a +1 turn reverses into phase 2.
                    If probe = -1 Then
                        OutputCount = OutputCount + 1
                        xs(OutputCount + xBase) = xs(ahead - 1 + xBase)
                        ys(OutputCount + yBase) = ys(ahead - 1 + yBase)
                        indices(OutputCount + indexBase) = ahead - 1 + LowerBound
                        OutputCount = OutputCount + 1
                        xs(OutputCount + xBase) = xs(ahead + xBase)
                        ys(OutputCount + yBase) = ys(ahead + yBase)
                        indices(OutputCount + indexBase) = ahead
                    Else
                        Phase = 2
                    End If
                    Cursor = ahead
                End If
            End If
        Loop While Phase = 1
    End Sub

    ''' <summary>
    ''' Phase 2 handler: locates the current input point against the output by scanning back from
    ''' the newest entry to entry 1. It cuts the output back to the entry found, and sets ErrorCode
    ''' 206 if none qualifies.
    ''' </summary>
    Public Sub MergeBackward(ByRef xs() As Double, xBase As Integer, ByRef ys() As Double, yBase As Integer, ByRef indices() As Integer, indexBase As Integer)
        Dim crossX As Double
        Dim crossY As Double
        Dim crosses As Boolean
        Do
            Dim back As Integer
            ' state: 1 means the point is on the -1 side, 2 is a collinear case resolved by
            ' distance, 3 is a crossing, -1 is a collinear case waiting on the next entry, and 0
            ' keeps scanning.
            Dim state As Integer = 0
            back = OutputCount
            Dim side As Integer
            Dim probe As Integer
            Do
                ' Only unmarked entries, with an absolute index of at most LowerBound, are tested
                ' against the ray; marked entries fall to the branches below.
                If Math.Abs(indices(back + indexBase)) <= LowerBound Then
                    side = ComputeCost(xs(Cursor + xBase), ys(Cursor + yBase), CentreX, CentreY, xs(back - 1 + xBase), ys(back - 1 + yBase), 0.0#)
                    If side = -1 Then
                        state = 1
                    ElseIf side = 0 Then
                        If Math.Abs(indices(back - 1 + indexBase)) <= LowerBound Then
                            back = back - 1
                            state = 2
                        ElseIf (xs(back - 2 + xBase) - CentreX) ^ 2.0# + (ys(back - 2 + yBase) - CentreY) ^ 2.0# >= (xs(back - 1 + xBase) - CentreX) ^ 2.0# + (ys(back - 1 + yBase) - CentreY) ^ 2.0# Then
                            back = back - 2
                            state = 2
                        Else
                            state = -1
                        End If
                    End If
                ElseIf state = -1 Then
                    ' After state -1, the marked predecessor is kept if it is at least as far from
                    ' the centre as the current point; otherwise the current point becomes the
                    ' pivot with state 3.
                    If (xs(back - 1 + xBase) - CentreX) ^ 2.0# + (ys(back - 1 + yBase) - CentreY) ^ 2.0# >= (xs(Cursor + xBase) - CentreX) ^ 2.0# + (ys(Cursor + yBase) - CentreY) ^ 2.0# Then
                        back = back - 1
                        state = 2
                    Else
                        PivotX = xs(Cursor + xBase)
                        PivotY = ys(Cursor + yBase)
                        state = 3
                    End If
                Else
                    ' For other marked entries, the current input edge is tested against the
                    ' output edge ending there, and any crossing is written straight into the
                    ' pivot.
                    TestSegmentIntersection(0, xs(Cursor - 1 + xBase), ys(Cursor - 1 + yBase), xs(Cursor + xBase), ys(Cursor + yBase), xs(back - 1 + xBase), ys(back - 1 + yBase), xs(back + xBase), ys(back + yBase), PivotX, PivotY, crosses)
                    If crosses Then
                        state = 3
                    End If
                End If
                If state > 0 Then GoTo Found
                back = back - 1
            Loop While back >= 1
            ErrorCode = 206
            Exit Sub
Found:
            ' A crossing truncates the output to the entry before it and hands over to phase 6.
            If state = 3 Then
                Phase = 6
                OutputCount = back - 1
            Else
                OutputCount = back
                PivotX = xs(Cursor - 1 + xBase)
                PivotY = ys(Cursor - 1 + yBase)
                ' For state 1, the entry moves to where the ray from the centre to the current
                ' point meets the edge before it, and its index is negated.
                If state = 1 Then
                    TestSegmentIntersection(1, CentreX, CentreY, xs(Cursor + xBase), ys(Cursor + yBase), xs(OutputCount - 1 + xBase), ys(OutputCount - 1 + yBase), xs(OutputCount + xBase), ys(OutputCount + yBase), crossX, crossY, crosses)
                    xs(OutputCount + xBase) = crossX
                    ys(OutputCount + yBase) = crossY
                    indices(OutputCount + indexBase) = 0 - Math.Abs(indices(OutputCount + indexBase))
                End If
                side = ComputeCost(xs(Cursor + 1 + xBase), ys(Cursor + 1 + yBase), CentreX, CentreY, xs(Cursor + xBase), ys(Cursor + yBase), 0.0#)
                ' A further +1 turn keeps walking backward in another pass of the outer loop.
                If side = 1 Then
                    Cursor = Cursor + 1
                Else
                    back = Cursor + 1
                    ' A -1 turn against the pivot hands over to phase 5. Otherwise collinear
                    ' points are skipped, and a -1 side resumes phase 1 with the same two appended
                    ' entries MergeForward adds, while a +1 side stays in phase 2.
                    If ComputeCost(xs(back + xBase), ys(back + yBase), PivotX, PivotY, xs(Cursor + xBase), ys(Cursor + yBase), 0.0#) = -1 Then
                        Phase = 5
                        Cursor = back
                    Else
                        If side = -1 Then
                            probe = -1
                        Else
                            Do
                                back = back + 1
                                probe = ComputeCost(xs(back + xBase), ys(back + yBase), CentreX, CentreY, xs(Cursor + xBase), ys(Cursor + yBase), 0.0#)
                            Loop While probe = 0
                        End If
                        If probe = -1 Then
                            Phase = 1
                            OutputCount = OutputCount + 1
                            xs(OutputCount + xBase) = xs(back - 1 + xBase)
                            ys(OutputCount + yBase) = ys(back - 1 + yBase)
                            indices(OutputCount + indexBase) = back - 1 + LowerBound
                            OutputCount = OutputCount + 1
                            xs(OutputCount + xBase) = xs(back + xBase)
                            ys(OutputCount + yBase) = ys(back + yBase)
                            indices(OutputCount + indexBase) = back
                        End If
                        Cursor = back
                    End If
                End If
            End If
        Loop While Phase = 2
    End Sub
End Class
