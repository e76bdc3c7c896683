' Holds the step routines of a walk driven by Phase, plus a walk through triangle neighbours and a
' walk round a convex polygon. InsertVertex, TraceBoundary, AdvanceFrontEdge and FinishTriangle
' each scan input vertices from Cursor up to LowerBound. They test those vertices with ComputeCost
' and TestSegmentIntersection against CentreX, CentreY, PivotX, PivotY and the last output point,
' append points at OutputCount, and leave the next Phase and Cursor in the shared fields; a scan
' that runs out sets ErrorCode 207 to 210 instead. LocatePointInTriangle walks neighbours by
' barycentric weights. SearchNearestEdge and FindEndpoints share one walk round a convex polygon,
' for its narrowest edge–vertex gap and its farthest pair.
Partial Friend Class Triangulator

#Region "Module Variables"
#End Region

#Region "First Subroutine InsertVertex"
    ''' <summary>
    ''' Scans input edges index→index+1 from Cursor for the first one crossed in one of three ways
    ''' by the segment from the centre to the last output point, and records which way in exitCase.
    ''' Each way sets Phase and Cursor differently below, and exitCase 0 means none was found.
    ''' Output points share xs, ys and labels with the input, at OutputCount plus each array's
    ''' offset, so appending overwrites the entries from there up.
    ''' </summary>
    Public Sub InsertVertex(ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef labels As Integer(), labelOffset As Integer)
        Dim crossSide As Integer, side As Integer
        Dim crosses As Boolean
        Dim scan As Integer, exitCase As Integer
        Dim index As Integer = Cursor
        Dim turn As Integer
        Do
            ' An edge whose end already equals the last output point is skipped together with the
            ' edge after it, by stepping two.
            If xs(index + 1 + xOffset) = xs(OutputCount + xOffset) And ys(index + 1 + yOffset) = ys(OutputCount + yOffset) Then
                index = index + 2
            Else
                ' Mode 1 test of centre→last output point against the current edge; the crossing
                ' point is left in PivotX, PivotY, and the branches below read it there.
                TestSegmentIntersection(1, CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), xs(index + xOffset), ys(index + yOffset), xs(index + 1 + xOffset), ys(index + 1 + yOffset), PivotX, PivotY, crosses)
                If crosses Then
                    ' ComputeCost results are compared only with -1, 0 and 1; a result of 1 for
                    ' the edge end against centre→edge start selects the first two cases.
                    If ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(index + xOffset), ys(index + yOffset), 0.0) = 1 Then
                        ' Squared distances from the centre. If the last output point is at least
                        ' as far out as the crossing, this is exitCase 1, but only once
                        ' OutputCount is above 0; with only output entry 0 the scan goes on.
                        If (xs(OutputCount + xOffset) - CentreX) ^ 2 + (ys(OutputCount + yOffset) - CentreY) ^ 2 >= (PivotX - CentreX) ^ 2 + (PivotY - CentreY) ^ 2 Then
                            If OutputCount > 0 Then
                                exitCase = 1
                                Exit Do
                            End If
                        Else
                            ' The crossing lies beyond the last output point, so exitCase 2 needs
                            ' the edge start to give -1 against centre→last output.
                            side = ComputeCost(xs(index + xOffset), ys(index + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
                            If side = -1 Then
                                exitCase = 2
                                Exit Do
                            End If
                        End If
                    Else
                        ' For the other orientation of the edge, exitCase 3 needs the edge end to
                        ' give -1 against centre→last output.
                        side = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
                        If side = -1 Then
                            exitCase = 3
                            Exit Do
                        End If
                    End If
                End If
                index = index + 1
            End If
        Loop While index < LowerBound
        ' No case was found before index reached LowerBound; Phase, Cursor and the output are left
        ' unchanged.
        If exitCase = 0 Then
            ErrorCode = 207
            Return
        End If
        If exitCase = 3 Then
            Phase = 1
            Cursor = index + 1
            ' Two points are appended: first the edge start itself when ComputeCost gives 0 for
            ' it, otherwise the crossing held in PivotX, PivotY; then the vertex at the new
            ' Cursor.
            Dim placement As Integer = ComputeCost(xs(index + xOffset), ys(index + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
            OutputCount = OutputCount + 1
            If placement = 0 Then
                xs(OutputCount + xOffset) = xs(index + xOffset)
                ys(OutputCount + yOffset) = ys(index + yOffset)
                labels(OutputCount + labelOffset) = index + LowerBound
            Else
                xs(OutputCount + xOffset) = PivotX
                ys(OutputCount + yOffset) = PivotY
                ' A negative label marks a crossing rather than an input vertex and carries the
                ' edge end: index 4 with LowerBound 10 gives -15. TraceBoundary reads this sign.
                labels(OutputCount + labelOffset) = -(index + 1 + LowerBound)
            End If
            OutputCount = OutputCount + 1
            xs(OutputCount + xOffset) = xs(Cursor + xOffset)
            ys(OutputCount + yOffset) = ys(Cursor + yOffset)
            labels(OutputCount + labelOffset) = Cursor
            Return
        End If
        If exitCase = 1 Then
            Cursor = index + 1
            ' If the vertex after the crossed edge gives 1 against centre→last output, nothing is
            ' appended and Phase 2 carries on from there.
            If ComputeCost(xs(Cursor + xOffset), ys(Cursor + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0) = 1 Then
                Phase = 2
                Return
            End If
            scan = Cursor + 1
            ' The next vertex scan is tested against centre→Cursor vertex and against crossed edge
            ' start→Cursor vertex.
            side = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), CentreX, CentreY, xs(Cursor + xOffset), ys(Cursor + yOffset), 0.0)
            crossSide = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), xs(index + xOffset), ys(index + yOffset), xs(Cursor + xOffset), ys(Cursor + yOffset), 0.0)
            ' Phase 5 keeps the crossed edge's start as the pivot and moves Cursor on to scan
            ' without appending.
            If side <= 0 And crossSide = -1 Then
                Phase = 5
                PivotX = xs(index + xOffset)
                PivotY = ys(index + yOffset)
                Cursor = scan
                Return
            End If
            If side <> 0 Then
                turn = side
            Else
                ' Skips vertices giving 0 against centre→Cursor vertex. The loop stops only at the
                ' first nonzero result, so such a vertex must exist before the arrays end.
                Do
                    scan = scan + 1
                    turn = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), CentreX, CentreY, xs(Cursor + xOffset), ys(Cursor + yOffset), 0.0)
                Loop While turn = 0
            End If
            ' Example: with Cursor 5, if vertex 6 gives 0 and vertex 7 gives -1, scan ends at 7,
            ' vertices 6 and 7 are appended and Cursor becomes 7. When side was already nonzero,
            ' scan - 1 is the Cursor vertex itself.
            If turn = 1 Then
                Phase = 2
            Else
                Phase = 1
                OutputCount = OutputCount + 1
                xs(OutputCount + xOffset) = xs(scan - 1 + xOffset)
                ys(OutputCount + yOffset) = ys(scan - 1 + yOffset)
                labels(OutputCount + labelOffset) = scan - 1 + LowerBound
                OutputCount = OutputCount + 1
                xs(OutputCount + xOffset) = xs(scan + xOffset)
                ys(OutputCount + yOffset) = ys(scan + yOffset)
                labels(OutputCount + labelOffset) = scan
            End If
            Cursor = scan
            Return
        End If
        ' exitCase 2 sets Phase 6 with Cursor after the crossed edge. The pivot stays at the
        ' crossing unless the new Cursor vertex gives 0 against centre→last output; in that case
        ' the vertex becomes the pivot.
        Phase = 6
        Cursor = index + 1
        If ComputeCost(xs(Cursor + xOffset), ys(Cursor + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0) = 0 Then
            PivotX = xs(Cursor + xOffset)
            PivotY = ys(Cursor + yOffset)
        End If
    End Sub
#End Region

#Region "Second Subroutine TraceBoundary"
    ''' <summary>
    ''' Walks from Cursor for an input edge that the segment from vertex LowerBound to the last
    ''' output point crosses. The crossing must lie away from that output point and the edge end
    ''' must give 1 against centre→vertex LowerBound; such an edge hands on to Phase 2. Reaching the
    ''' edge before LowerBound ends with Phase 7 and appends vertex LowerBound.
    ''' </summary>
    Public Sub TraceBoundary(ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef labels As Integer(), labelOffset As Integer)
        Dim crossX As Double, crossY As Double
        Dim crosses As Boolean
        Dim index As Integer, pivotSide As Integer
        ' Tolerance scaled by the squared length of that segment, so the closeness test below
        ' works in squared units: for a segment of length 10 it is 100 * Tolerance.
        Dim minDistance As Double = Tolerance * ((xs(LowerBound + xOffset) - xs(OutputCount + xOffset)) ^ 2 + (ys(LowerBound + yOffset) - ys(OutputCount + yOffset)) ^ 2)
        index = Cursor
        ' Applies when the last output point is an input vertex (label not negative) and the edge
        ' after Cursor does not end at LowerBound. The next vertex is then tested first against
        ' centre→last output and against previous output→last output.
        If Not (labels(OutputCount + labelOffset) < 0 Or index + 1 = LowerBound) Then
            Dim centreSide As Integer = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
            pivotSide = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), xs(OutputCount - 1 + xOffset), ys(OutputCount - 1 + yOffset), xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
            If centreSide = 1 And pivotSide = -1 Then
                Phase = 2
                Cursor = index + 1
                Return
            End If
            ' After this early test the walk starts one edge later, so the pivot-based first edge
            ' below is used only when the test was skipped.
            index = index + 1
        End If
        Do
            ' This check comes before the crossing test, so any start below LowerBound returns
            ' here at the latest, and ErrorCode 208 is reached only when Cursor starts at or past
            ' LowerBound.
            If index + 1 = LowerBound Then
                Phase = 7
                Cursor = LowerBound
                OutputCount = OutputCount + 1
                xs(OutputCount + xOffset) = xs(LowerBound + xOffset)
                ys(OutputCount + yOffset) = ys(LowerBound + yOffset)
                labels(OutputCount + labelOffset) = LowerBound
                Return
            End If
            If index = Cursor Then
                ' On the first edge the crossing is tested from PivotX, PivotY instead of from the
                ' vertex at Cursor.
                TestSegmentIntersection(0, xs(LowerBound + xOffset), ys(LowerBound + yOffset), xs(OutputCount + xOffset), ys(OutputCount + yOffset), PivotX, PivotY, xs(index + 1 + xOffset), ys(index + 1 + yOffset), crossX, crossY, crosses)
            Else
                TestSegmentIntersection(0, xs(LowerBound + xOffset), ys(LowerBound + yOffset), xs(OutputCount + xOffset), ys(OutputCount + yOffset), xs(index + xOffset), ys(index + yOffset), xs(index + 1 + xOffset), ys(index + 1 + yOffset), crossX, crossY, crosses)
            End If
            If crosses Then
                ' A crossing within the scaled tolerance of the last output point is ignored.
                If Not ((xs(OutputCount + xOffset) - crossX) ^ 2 + (ys(OutputCount + yOffset) - crossY) ^ 2 <= minDistance) Then
                    If ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(LowerBound + xOffset), ys(LowerBound + yOffset), 0.0) = 1 Then
                        Phase = 2
                        Cursor = index + 1
                        Return
                    End If
                End If
            End If
            index = index + 1
        Loop While index < LowerBound
        ErrorCode = 208
    End Sub
#End Region

#Region "Third Subroutine AdvanceFrontEdge"
    ''' <summary>
    ''' Walks from Cursor with the vertex before Cursor as the reference point prev. At the edge
    ''' starting at prev it repeats the turn steps of InsertVertex's exitCase 1, with the pivot in
    ''' place of the crossed edge start. At other edges it looks for a crossing of prev→last output
    ''' whose end gives 1 against centre→prev, which hands on to Phase 2. ErrorCode 209 means
    ''' neither was found.
    ''' </summary>
    Public Sub AdvanceFrontEdge(ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef labels As Integer(), labelOffset As Integer)
        Dim pivotSide As Integer, centreSide As Integer
        Dim crossX As Double, crossY As Double
        Dim crosses As Boolean
        Dim index As Integer, scan As Integer, turn As Integer
        Dim prevY As Double
        Dim prevX As Double = xs(Cursor - 1 + xOffset)
        prevY = ys(Cursor - 1 + yOffset)
        index = Cursor
        Do
            ' Edges ending at prev are passed over.
            If Not (xs(index + 1 + xOffset) = prevX And ys(index + 1 + yOffset) = prevY) Then
                If xs(index + xOffset) = prevX And ys(index + yOffset) = prevY Then
                    scan = index + 1
                    centreSide = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), CentreX, CentreY, prevX, prevY, 0.0)
                    pivotSide = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), PivotX, PivotY, prevX, prevY, 0.0)
                    ' When centreSide is 0 or less and pivotSide is -1, this edge gives no result
                    ' and the walk moves on.
                    If Not (centreSide <= 0 And pivotSide = -1) Then
                        If centreSide <> 0 Then
                            turn = centreSide
                        Else
                            ' The same skip of zero results as in InsertVertex, ending only at the
                            ' first nonzero one.
                            Do
                                scan = scan + 1
                                turn = ComputeCost(xs(scan + xOffset), ys(scan + yOffset), CentreX, CentreY, prevX, prevY, 0.0)
                            Loop While turn = 0
                        End If
                        If turn = 1 Then
                            Phase = 2
                        Else
                            Phase = 1
                            OutputCount = OutputCount + 1
                            xs(OutputCount + xOffset) = xs(scan - 1 + xOffset)
                            ys(OutputCount + yOffset) = ys(scan - 1 + yOffset)
                            labels(OutputCount + labelOffset) = scan - 1 + LowerBound
                            OutputCount = OutputCount + 1
                            xs(OutputCount + xOffset) = xs(scan + xOffset)
                            ys(OutputCount + yOffset) = ys(scan + yOffset)
                            labels(OutputCount + labelOffset) = scan
                        End If
                        Cursor = scan
                        Return
                    End If
                Else
                    TestSegmentIntersection(0, prevX, prevY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), xs(index + xOffset), ys(index + yOffset), xs(index + 1 + xOffset), ys(index + 1 + yOffset), crossX, crossY, crosses)
                    If crosses Then
                        centreSide = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, prevX, prevY, 0.0)
                        If centreSide = 1 Then
                            Phase = 2
                            Cursor = index + 1
                            Return
                        End If
                    End If
                End If
            End If
            index = index + 1
        Loop While index < LowerBound
        ErrorCode = 209
    End Sub
#End Region

#Region "Fourth Subroutine FinishTriangle"
    ''' <summary>
    ''' Walks from Cursor for an edge that the segment from the pivot to the last output point
    ''' crosses, where the edge end gives -1 against both centre→edge start and centre→last output.
    ''' It then appends the same two points as InsertVertex's exitCase 3, but from this crossing,
    ''' and sets Phase 1; ErrorCode 210 means no such edge was found.
    ''' </summary>
    Public Sub FinishTriangle(ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef labels As Integer(), labelOffset As Integer)
        Dim crossX As Double, crossY As Double
        Dim crosses As Boolean
        Dim frontSide As Integer, index As Integer
        Dim prevY As Double
        Dim prevX As Double = xs(Cursor - 1 + xOffset)
        prevY = ys(Cursor - 1 + yOffset)
        index = Cursor
        Do
            TestSegmentIntersection(0, PivotX, PivotY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), xs(index + xOffset), ys(index + yOffset), xs(index + 1 + xOffset), ys(index + 1 + yOffset), crossX, crossY, crosses)
            If crosses Then
                Dim edgeSide As Integer = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(index + xOffset), ys(index + yOffset), 0.0)
                frontSide = ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
                If edgeSide = -1 And frontSide = -1 Then
                    ' An edge that starts exactly at the pivot is refused when its end gives -1
                    ' against prev→pivot. OrElse means this ComputeCost call is made only for such
                    ' an edge.
                    If (xs(index + xOffset) <> PivotX Or ys(index + yOffset) <> PivotY) OrElse ComputeCost(xs(index + 1 + xOffset), ys(index + 1 + yOffset), prevX, prevY, PivotX, PivotY, 0.0) <> -1 Then
                        Phase = 1
                        Cursor = index + 1
                        Dim placement As Integer = ComputeCost(xs(index + xOffset), ys(index + yOffset), CentreX, CentreY, xs(OutputCount + xOffset), ys(OutputCount + yOffset), 0.0)
                        OutputCount = OutputCount + 1
                        If placement = 0 Then
                            xs(OutputCount + xOffset) = xs(index + xOffset)
                            ys(OutputCount + yOffset) = ys(index + yOffset)
                            labels(OutputCount + labelOffset) = index + LowerBound
                        Else
                            ' The crossing from this call is stored, not PivotX, PivotY, with the
                            ' same negative label encoding.
                            xs(OutputCount + xOffset) = crossX
                            ys(OutputCount + yOffset) = crossY
                            labels(OutputCount + labelOffset) = -(index + 1 + LowerBound)
                        End If
                        OutputCount = OutputCount + 1
                        xs(OutputCount + xOffset) = xs(Cursor + xOffset)
                        ys(OutputCount + yOffset) = ys(Cursor + yOffset)
                        labels(OutputCount + labelOffset) = Cursor
                        Return
                    End If
                End If
            End If
            index = index + 1
        Loop While index < LowerBound
        ErrorCode = 210
    End Sub
#End Region

#Region "Fifth Subroutine LocatePointInTriangle"
    ''' <summary>
    ''' Walks from triangle across neighbours toward (px, py), visiting at most maxSteps triangles,
    ''' with w1, w2, w3 the point's weights for vertices 1, 2, 3. location ends as 0 inside, 1 to 3
    ''' on edge k (vertex k to the next), 4 to 6 at vertex 1, 2 or 3, or -k outside edge k with no
    ''' neighbour there. triangle holds the last one visited; after ErrorCode 226, location is still
    ''' 0.
    ''' </summary>
    Public Sub LocatePointInTriangle(ByRef px As Double, ByRef py As Double, ByRef maxSteps As Integer, ByRef coords As Double(,), ByRef vertices As Integer(,), ByRef neighbours As Integer(,), ByRef triangle As Integer, ByRef location As Integer)
        Dim node2 As Integer, node3 As Integer
        Dim w1 As Double, w2 As Double, w3 As Double
        Dim nextTriangle As Integer
        Dim dy23 As Double, dyp As Double, det As Double, dxp As Double, dx23 As Double, dy13 As Double
        Dim steps As Integer = 0
        location = 0
        Do
            steps = steps + 1
            If steps > maxSteps Then
                ErrorCode = 226
                Return
            End If
            Dim node1 As Integer = vertices(1, triangle)
            node2 = vertices(2, triangle)
            node3 = vertices(3, triangle)
            Dim dx13 As Double = coords(1, node1) - coords(1, node3)
            dy13 = coords(2, node1) - coords(2, node3)
            dx23 = coords(1, node2) - coords(1, node3)
            dy23 = coords(2, node2) - coords(2, node3)
            dxp = px - coords(1, node3)
            dyp = py - coords(2, node3)
            ' Example: vertices (0,0), (1,0), (0,1) give det 1; P = (0.25, 0.25) gives weights
            ' 0.5, 0.25, 0.25, which is inside. P = (1, 1) gives w1 = -1, so the walk moves to
            ' neighbours(2, triangle).
            det = dx13 * dy23 - dy13 * dx23
            w1 = (dxp * dy23 - dyp * dx23) / det ' Barycentric cords
            w2 = (dx13 * dyp - dy13 * dxp) / det
            w3 = 1.0 - w1 - w2
            If w1 > Tolerance And w2 > Tolerance And w3 > Tolerance Then ' P is Interior
                Exit Do
            End If
            ' Only the first weight found negative, in the order w1, w2, w3, chooses the next
            ' triangle. Neighbour k lies across the edge from vertex k to the next vertex, and a
            ' value of 0 or less means there is none.
            If w1 < -Tolerance Then ' w1 negative
                nextTriangle = neighbours(2, triangle)
                If nextTriangle <= 0 Then
                    location = -2
                    Return
                End If
            ElseIf w2 <= -Tolerance Then ' w2 negative
                nextTriangle = neighbours(3, triangle)
                If nextTriangle <= 0 Then
                    location = -3
                    Return
                End If
            ElseIf w3 < -Tolerance Then ' w3 negative
                nextTriangle = neighbours(1, triangle)
                If nextTriangle <= 0 Then
                    location = -1
                    Return
                End If
            Else
                ' Here every weight is at least -Tolerance and at least one is at most Tolerance.
                ' One small weight puts P on the opposite edge; two put it at the remaining
                ' vertex.
                If w1 <= Tolerance Then
                    If w2 <= Tolerance Then
                        location = 6
                        Return
                    End If
                    If w3 <= Tolerance Then
                        location = 5
                        Return
                    End If
                    location = 2
                    Return
                End If
                If w2 <= Tolerance Then
                    If w3 <= Tolerance Then
                        location = 4
                        Return
                    End If
                    location = 3
                    Return
                End If
                location = 1
                Return
            End If
            triangle = nextTriangle
        Loop
    End Sub
#End Region

#Region "Sixth Function NextCyclicIndex"
    ''' <summary>
    ''' Wraps index into lower..upper: with lower 1 and upper 5, index 6 gives 1 and index 0 gives
    ''' 5. A span of 0 (upper = lower - 1) returns lower without calling PositiveModulo, whose
    ''' integer Mod by 0 would throw DivideByZeroException.
    ''' </summary>
    Public Function NextCyclicIndex(ByRef index As Integer, ByRef lower As Integer, ByRef upper As Integer) As Integer
        Dim result As Integer
        Dim span As Integer = upper + 1 - lower
        If span = 0 Then
            result = lower
        Else
            result = lower + PositiveModulo(index - lower, span)
        End If
        Return result
    End Function
#End Region

#Region "Seventh Function PositiveModulo"
    ''' <summary>
    ''' Visual Basic's Mod keeps the sign of value, so a negative remainder is lifted by the
    ''' divisor's size: -7 and 3 give -1, then 2.
    ''' </summary>
    Public Function PositiveModulo(ByRef value As Integer, ByRef divisor As Integer) As Integer
        Dim result As Integer = value Mod divisor
        If result < 0 Then
            result = result + Math.Abs(divisor)
        End If
        Return result
    End Function
#End Region

#Region "Eighth Subroutine SearchNearestEdge"
    ''' <summary>
    ''' Uses the same walk as FindEndpoints round a convex polygon of count vertices, vertex i at
    ''' xs(i + xOffset - 1), to find the least squared distance from a vertex to the line of an
    ''' edge. minDistance gets that value, edgeStart the vertex and edgeEnd one end of the edge it
    ''' was measured against.
    ''' </summary>
    Public Sub SearchNearestEdge(ByRef count As Integer, ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef edgeStart As Integer, ByRef edgeEnd As Integer, ByRef minDistance As Double)
        Dim second As Integer, first As Integer, third As Integer
        Dim upperFactor As Double, distance As Double, deltaY As Double
        Dim nextIndex As Integer, pointC As Integer, pointA As Integer, pointB As Integer, stopIndex As Integer
        Dim deltaX As Double, nextArea As Double, area As Double
        ' Orientation values are compared with a relative margin: a new value counts as larger
        ' above old * (1 + Tolerance), smaller below old * (1 - Tolerance), and a tie in between.
        Dim lowerFactor As Double = 1.0 - Tolerance
        upperFactor = 1.0 + Tolerance
        ' The walk starts on the closing edge count→1 with vertex 2, and moves third on while
        ' Orientation keeps growing; stopIndex records where third stopped.
        first = count
        second = 1
        third = 2
        area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
        Do
            nextArea = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + 1 + xOffset - 1), ys(third + 1 + yOffset - 1))
            If nextArea <= area * upperFactor Then
                Exit Do
            End If
            area = nextArea
            third = third + 1
        Loop
        stopIndex = third
        minDistance = 0.0
        area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
        Do
            ' Only this look-ahead wraps, so with third = count it compares vertex 1.
            nextIndex = NextCyclicIndex(third + 1, 1, count)
            nextArea = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(nextIndex + xOffset - 1), ys(nextIndex + yOffset - 1))
            ' Larger: the far vertex advances, and first is measured against the edge from third
            ' to third + 1, whose index wraps to 1 past count.
            If nextArea > area * upperFactor Then
                pointA = first
                pointB = third
                third = third + 1
                pointC = third
                If pointC > count Then
                    pointC = 1
                End If
                area = nextArea
            ElseIf nextArea < area * lowerFactor Then
                pointA = third
                pointB = first
                pointC = second
                first = second
                second = first + 1
                area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
            Else
                pointA = third
                pointB = first
                pointC = second
                third = third + 1
                first = second
                second = first + 1
                area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
            End If
            ' An overrun ends the walk with ErrorCode 201, and the best pair found so far is kept.
            If first > stopIndex Or third > count Then
                ErrorCode = 201
                Return
            End If
            deltaX = xs(pointC + xOffset - 1) - xs(pointB + xOffset - 1)
            deltaY = ys(pointC + yOffset - 1) - ys(pointB + yOffset - 1)
            ' Squared distance from pointA to the line through pointB and pointC: B = (0,0), C =
            ' (2,0), A = (1,3) gives (3*2 - 1*0)^2 / 4 = 9.
            distance = ((ys(pointA + yOffset - 1) - ys(pointB + yOffset - 1)) * deltaX - (xs(pointA + xOffset - 1) - xs(pointB + xOffset - 1)) * deltaY) ^ 2 / (deltaX ^ 2 + deltaY ^ 2)
            ' minDistance starts at 0, so the first pair always counts; after a zero distance the
            ' next pair replaces it too. The walk ends once the edge starts at stopIndex and the
            ' far vertex is count.
            If distance < minDistance Or minDistance <= 0.0 Then
                minDistance = distance
                edgeStart = pointA
                edgeEnd = pointB
            End If
        Loop While Not (first = stopIndex And third = count)
    End Sub
#End Region

#Region "Ninth Subroutine FindEndpoints"
    ''' <summary>
    ''' Diameter of a convex polygon whose vertex i (1 to count, counter-clockwise) lies at
    ''' xs(i + xOffset - 1): i1 and i2 are the two vertices farthest apart and diamSq their squared
    ''' distance. The walk round the polygon is the one of SearchNearestEdge; each vertex reached
    ''' opposite an edge is measured against both ends of that edge. A walk that overruns stops with
    ''' ErrorCode 200.
    ''' </summary>
    Public Sub FindEndpoints(ByRef count As Integer, ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef i1 As Integer, ByRef i2 As Integer, ByRef diamSq As Double)
        Dim first As Integer, second As Integer, third As Integer, nextIndex As Integer, stopIndex As Integer
        Dim area As Double, nextArea As Double
        Dim lowerFactor As Double = 1.0 - Tolerance
        Dim upperFactor As Double = 1.0 + Tolerance
        ' Starts on the closing edge count→1 and moves third to the vertex with the largest
        ' Orientation for that edge, within the Tolerance margin.
        first = count
        second = 1
        third = 2
        area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
        Do
            nextArea = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + 1 + xOffset - 1), ys(third + 1 + yOffset - 1))
            If nextArea <= area * upperFactor Then
                Exit Do
            End If
            area = nextArea
            third = third + 1
        Loop
        stopIndex = third
        diamSq = 0.0
        ' Both ends of the first edge are measured against that far vertex before the walk begins.
        MeasurePair(first, third, xs, xOffset, ys, yOffset, i1, i2, diamSq)
        MeasurePair(second, third, xs, xOffset, ys, yOffset, i1, i2, diamSq)
        Do
            nextIndex = NextCyclicIndex(third + 1, 1, count)
            nextArea = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(nextIndex + xOffset - 1), ys(nextIndex + yOffset - 1))
            ' The same three cases as SearchNearestEdge: the far vertex moves, the edge moves, or
            ' both move when the edge and the far edge are parallel.
            If nextArea > area * upperFactor Then
                third = third + 1
                area = nextArea
            ElseIf nextArea < area * lowerFactor Then
                first = second
                second = first + 1
                area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
            Else
                third = third + 1
                first = second
                second = first + 1
                area = Orientation(xs(first + xOffset - 1), ys(first + yOffset - 1), xs(second + xOffset - 1), ys(second + yOffset - 1), xs(third + xOffset - 1), ys(third + yOffset - 1))
            End If
            ' On an overrun, i1, i2 and diamSq keep the best pair found so far.
            If first > stopIndex Or third > count Then
                ErrorCode = 200
                Return
            End If
            ' The vertex before the far one is measured too, for when both moved past parallel edges.
            If third - 1 > second Then MeasurePair(second, third - 1, xs, xOffset, ys, yOffset, i1, i2, diamSq)
            MeasurePair(first, third, xs, xOffset, ys, yOffset, i1, i2, diamSq)
            MeasurePair(second, third, xs, xOffset, ys, yOffset, i1, i2, diamSq)
        Loop While Not (first = stopIndex And third = count)
    End Sub

    ''' <summary>
    ''' Keeps the pair (first, second) in i1, i2 when its squared distance beats diamSq.
    ''' </summary>
    Private Sub MeasurePair(ByVal first As Integer, ByVal second As Integer, ByRef xs As Double(), xOffset As Integer, ByRef ys As Double(), yOffset As Integer, ByRef i1 As Integer, ByRef i2 As Integer, ByRef diamSq As Double)
        ' Squared distance, with no square root taken: (0,0) and (3,4) give 25. An equal distance
        ' does not replace the pair already held, and because diamSq starts at 0, coincident
        ' points never count.
        Dim distance As Double = (xs(first + xOffset - 1) - xs(second + xOffset - 1)) ^ 2 + (ys(first + yOffset - 1) - ys(second + yOffset - 1)) ^ 2
        If distance > diamSq Then
            diamSq = distance
            i1 = first
            i2 = second
        End If
    End Sub
#End Region
End Class
