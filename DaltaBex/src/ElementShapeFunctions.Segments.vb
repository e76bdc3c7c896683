' Embedded bolts are cut into straight bar segments, one per plane element they cross, and these
' segments feed both element stiffness and post-solve force results. BuildSegments fills the
' shared Segments array from ModelData. AssembleElements adds each active, unyielded segment's
' axial bar stiffness from BuildBarStiffness to its host element, through shape functions
' evaluated at the segment ends. After a solve, UpdateSegmentLoads accumulates axial forces and
' writes result grids, while ComputeSegmentResiduals reports the same totals without storing them.
' A segment takes part only from its own Stage onward, and drops out of stiffness and force
' updates once Yielded is set.
Imports DaltaBex.Strutture

Friend Module ElementShapeFunctions

    ''' <summary>
    ''' Bolt segments indexed from 1. Slot 0 comes from ReDim Segments(0) in BuildSegments and is
    ''' never filled, and every loop here starts at 1.
    ''' </summary>
    Public Segments As BoltSegments()

    ''' <summary>
    ''' After a solve, records a segment's end displacements and adds this step's axial force
    ''' increment to segmentForces. displacements holds the global end displacements (rows 1-2 for
    ''' the first end, rows 3-4 for the second), used for the grid and the length check.
    ''' elementDisplacements is rotated to local axes for the force. Each stage owns six columns
    ''' starting at 1 + 6 * (stage - 1), so stage 2 writes columns 7, 8, 10 and 11 of row
    ''' segmentIndex + 1.
    ''' </summary>
    Public Sub UpdateSegmentLoads(ByRef displacements As Double(,), ByRef stage As Integer, ByRef segmentIndex As Integer, ByRef elementNumber As Integer, ByRef elementDisplacements As Double(,), ByRef segmentForces As Double(,))
        Dim rotation As Double(,)
        Dim localDisplacements As Double(,)
        Dim angle As Double
        Dim initialLength As Double
        Dim deformedLength As Double
        Dim forceIncrement As Double()
        ' A segment installed at a later stage is skipped entirely, leaving its result rows
        ' untouched.
        If Segments(segmentIndex).Stage <= stage Then
            ModelData.ResultGrid12(segmentIndex + 1, 0) = segmentIndex
            ' The factor 100 applies only to the displayed values; the lengths and forces below
            ' use the unscaled displacements.
            ModelData.ResultGrid12(segmentIndex + 1, 1 + 6 * stage - 6) = displacements(1, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 2 + 6 * stage - 6) = displacements(2, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 4 + 6 * stage - 6) = displacements(3, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 5 + 6 * stage - 6) = displacements(4, 1) * 100
            ' Comparing the deformed end-to-end length with the original decides only the sign
            ' shown for the force, not its size.
            initialLength = Math.Sqrt((Segments(segmentIndex).X2Coordinate - Segments(segmentIndex).X1) ^ 2 + (Segments(segmentIndex).Y2Coordinate - Segments(segmentIndex).Y1) ^ 2)
            deformedLength = Math.Sqrt((Segments(segmentIndex).X2Coordinate + displacements(3, 1) - Segments(segmentIndex).X1 - displacements(1, 1)) ^ 2 + (Segments(segmentIndex).Y2Coordinate + displacements(4, 1) - Segments(segmentIndex).Y1 - displacements(2, 1)) ^ 2)
            ' Block-diagonal rotation by Beta, applied to each end's (u, v), so local rows 1 and 3
            ' hold the axial displacements of the two ends. With Beta = 0 it is the identity.
            rotation = New Double(4, 4) {}
            angle = Segments(segmentIndex).Beta
            rotation(1, 1) = Math.Cos(angle)
            rotation(1, 2) = Math.Sin(angle)
            rotation(1, 3) = 0
            rotation(1, 4) = 0
            rotation(2, 1) = -Math.Sin(angle)
            rotation(2, 2) = Math.Cos(angle)
            rotation(2, 3) = 0
            rotation(2, 4) = 0
            rotation(3, 1) = 0
            rotation(3, 2) = 0
            rotation(3, 3) = Math.Cos(angle)
            rotation(3, 4) = Math.Sin(angle)
            rotation(4, 1) = 0
            rotation(4, 2) = 0
            rotation(4, 3) = -Math.Sin(angle)
            rotation(4, 4) = Math.Cos(angle)
            localDisplacements = New Double(4, 1) {}
            FiniteElementMath.MultiplyMatrices(rotation, elementDisplacements, localDisplacements, 4, 4, 1)
            If Not Segments(segmentIndex).Yielded Then
                forceIncrement = New Double(2) {}
                ' Axial increment E*A/L times the difference of the local axial end displacements.
                ' For example, E*A/L = 100 with u1 = 0.003 and u2 = 0.001 gives 0.2, and both ends
                ' get the same value.
                forceIncrement(1) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
                forceIncrement(2) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
                ' segmentForces holds running totals across calls, so each solve's increment must
                ' be passed through here exactly once.
                segmentForces(segmentIndex, 1) = segmentForces(segmentIndex, 1) + forceIncrement(1)
                segmentForces(segmentIndex, 2) = segmentForces(segmentIndex, 2) + forceIncrement(2)
                ModelData.ResultGrid4(segmentIndex + 1, 0) = segmentIndex
                ' An elongated segment shows its first end negative and its second positive, and a
                ' shortened one the reverse. The magnitudes are the accumulated totals.
                If deformedLength >= initialLength Then
                    ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = -Math.Abs(segmentForces(segmentIndex, 1))
                    ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = Math.Abs(segmentForces(segmentIndex, 2))
                Else
                    ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = Math.Abs(segmentForces(segmentIndex, 1))
                    ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = -Math.Abs(segmentForces(segmentIndex, 2))
                End If
            Else
                ' A yielded segment shows blank force cells for this stage instead of numbers.
                ModelData.ResultGrid4(segmentIndex + 1, 0) = segmentIndex
                ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = ""
                ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same rotation and increment as UpdateSegmentLoads, but writes the would-be total
    ''' forces into residualForces without changing segmentForces: the first end negated, the second
    ''' as is. Inactive or yielded segments leave their residualForces row untouched.
    ''' </summary>
    Public Sub ComputeSegmentResiduals(ByRef displacements As Double(,), ByRef stage As Integer, ByRef segmentIndex As Integer, ByRef elementNumber As Integer, ByRef elementDisplacements As Double(,), ByRef segmentForces As Double(,), ByRef residualForces As Double(,))
        Dim localDisplacements As Double(,)
        Dim angle As Double
        Dim forceIncrement As Double()
        If Segments(segmentIndex).Stage <= stage And Not Segments(segmentIndex).Yielded Then
            Dim rotation As Double(,) = New Double(4, 4) {}
            angle = Segments(segmentIndex).Beta
            rotation(1, 1) = Math.Cos(angle)
            rotation(1, 2) = Math.Sin(angle)
            rotation(1, 3) = 0
            rotation(1, 4) = 0
            rotation(2, 1) = -Math.Sin(angle)
            rotation(2, 2) = Math.Cos(angle)
            rotation(2, 3) = 0
            rotation(2, 4) = 0
            rotation(3, 1) = 0
            rotation(3, 2) = 0
            rotation(3, 3) = Math.Cos(angle)
            rotation(3, 4) = Math.Sin(angle)
            rotation(4, 1) = 0
            rotation(4, 2) = 0
            rotation(4, 3) = -Math.Sin(angle)
            rotation(4, 4) = Math.Cos(angle)
            localDisplacements = New Double(4, 1) {}
            FiniteElementMath.MultiplyMatrices(rotation, elementDisplacements, localDisplacements, 4, 4, 1)
            forceIncrement = New Double(2) {}
            forceIncrement(1) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
            forceIncrement(2) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
            residualForces(segmentIndex, 1) = -(segmentForces(segmentIndex, 1) + forceIncrement(1))
            residualForces(segmentIndex, 2) = segmentForces(segmentIndex, 2) + forceIncrement(2)
        End If
    End Sub

    ''' <summary>
    ''' Clears the module's own state: the bolt segments and the liner element type.
    ''' </summary>
    Public Sub ResetState()
        ' Once Segments is Nothing, AssembleElements and the load routines would throw on UBound
        ' or indexing until BuildSegments runs again.
        Segments = Nothing
        _elementType = Nothing
    End Sub

    ''' <summary>
    ''' Stiffness of a two-node axial bar in global axes (u1, v1, u2, v2): k = E*A/L, with c and s
    ''' the cosine and sine of the bar angle. All 16 entries are written.
    ''' </summary>
    Public Sub BuildBarStiffness(ByRef youngModulus As Double, ByRef area As Double, ByRef length As Double, ByRef angle As Double, ByRef stiffness As Double(,))
        Dim k As Double = youngModulus * area / length
        ' Direction vector (c, s, -c, -s), with a 0 in slot 0 to match the 1-based matrix. K is k
        ' times its outer product, so at angle 0 K(1,1) = K(3,3) = k, K(1,3) = K(3,1) = -k, and
        ' every v entry is 0.
        Dim direction As Double() = {0, Math.Cos(angle), Math.Sin(angle), -Math.Cos(angle), -Math.Sin(angle)}
        Dim row, col As Integer
        For row = 1 To 4
            For col = 1 To 4
                stiffness(row, col) = k * direction(row) * direction(col)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Cuts every bolt of the embedded model type into one segment per plane element it crosses:
    ''' its line (XValues(1), YValues(1))-(XValues(2), YValues(2)) is clipped against each element
    ''' (corner nodes 1 to cornerCount, a convex polygon), and each piece of positive length becomes
    ''' an entry of Segments (index 0 unused). Triangles (Mode 1 and 2) have 3 corners; BeamGeometry
    ''' calls this with 4 for quadrilaterals.
    ''' </summary>
    Public Sub BuildSegments(Optional ByVal cornerCount As Short = 3)
        Dim bolt, elem, corner As Integer
        Dim x1, y1, dx, dy, tIn, tOut, area, ax, ay, bx, by, normalDist, slope As Double
        Dim xs(4), ys(4) As Double
        ' Restarts the array with only the unused slot 0, so a repeat call rebuilds every segment
        ' instead of appending.
        ReDim Segments(0)
        For bolt = 1 To UBound(ModelData.BoltElements)
            ' Only bolts of this model type are embedded; all others get no segments here.
            If ModelData.BoltElements(bolt).ModelType = ResourceStrings.GetString(19648) Then
                x1 = ModelData.BoltElements(bolt).XValues(1)
                y1 = ModelData.BoltElements(bolt).YValues(1)
                dx = ModelData.BoltElements(bolt).XValues(2) - x1
                dy = ModelData.BoltElements(bolt).YValues(2) - y1
                For elem = 1 To UBound(ModelData.Elements)
                    area = 0
                    For corner = 1 To cornerCount
                        xs(corner) = ModelData.Nodes(ModelData.Elements(elem).Nodes(corner)).XCoordinate
                        ys(corner) = ModelData.Nodes(ModelData.Elements(elem).Nodes(corner)).YCoordinate
                    Next
                    ' Shoelace sum gives twice the signed area, positive for counter-clockwise
                    ' corners. Only its sign is used, so the inside of every edge tests positive
                    ' whichever way the corners run. A zero-area element makes every value below
                    ' zero, so the whole bolt is kept for it.
                    For corner = 1 To cornerCount
                        area += xs(corner) * ys(corner Mod cornerCount + 1) - xs(corner Mod cornerCount + 1) * ys(corner)
                    Next
                    ' Cyrus-Beck: each edge keeps the part of the line on the inner side.
                    tIn = 0
                    tOut = 1
                    For corner = 1 To cornerCount
                        ax = xs(corner)
                        ay = ys(corner)
                        bx = xs(corner Mod cornerCount + 1)
                        by = ys(corner Mod cornerCount + 1)
                        ' normalDist is positive when the bolt start lies on the inner side of
                        ' edge A-B, and slope is how that value changes per unit t.
                        normalDist = Math.Sign(area) * ((bx - ax) * (y1 - ay) - (by - ay) * (x1 - ax))
                        slope = Math.Sign(area) * ((bx - ax) * dy - (by - ay) * dx)
                        ' For a parallel edge with the line outside it, tOut = -1 empties the
                        ' interval, so no segment is made.
                        If slope = 0 Then
                            If normalDist < 0 Then tOut = -1
                        ElseIf slope > 0 Then
                            ' The line crosses this edge at t = -normalDist / slope. A rising
                            ' value means it enters there and raises tIn; a falling one means it
                            ' leaves and caps tOut.
                            tIn = Math.Max(tIn, -normalDist / slope)
                        Else
                            tOut = Math.Min(tOut, -normalDist / slope)
                        End If
                    Next
                    ' Take the unit square (0,0), (1,0), (1,1), (0,1) and a bolt from (-1, 0.5) to
                    ' (2, 0.5). The right edge gives tOut = 2/3 and the left edge tIn = 1/3, while
                    ' the other two edges are parallel and inside. The kept piece runs from x = 0
                    ' to 1 with length 1. Pieces of 1e-6 or less, including empty intervals, are
                    ' dropped.
                    If (tOut - tIn) * Math.Sqrt(dx ^ 2 + dy ^ 2) > 0.000001 Then
                        ReDim Preserve Segments(UBound(Segments) + 1)
                        With Segments(UBound(Segments))
                            .PlaneElem = elem
                            .X1 = x1 + tIn * dx
                            .Y1 = y1 + tIn * dy
                            .X2Coordinate = x1 + tOut * dx
                            .Y2Coordinate = y1 + tOut * dy
                            .lung = (tOut - tIn) * Math.Sqrt(dx ^ 2 + dy ^ 2)
                            ' Every piece of one bolt has the bolt's direction, so all its
                            ' segments share the same Beta.
                            .Beta = Math.Atan2(.Y2Coordinate - .Y1, .X2Coordinate - .X1)
                            .MaterialType = ModelData.BoltElements(bolt).MaterialType
                            ' Material values are copied into the segment, so later edits to
                            ' BeamMaterials reach existing segments only after BuildSegments runs
                            ' again.
                            .YoungModulus = ModelData.BeamMaterials(.MaterialType).YoungModulus
                            .area = ModelData.BeamMaterials(.MaterialType).area
                            .Stage = ModelData.BoltElements(bolt).Stage
                            .Behaviour = ModelData.BoltElements(bolt).Behaviour
                            ' New segments start elastic; setting Yielded is what later removes a
                            ' segment from stiffness and force updates.
                            .Yielded = False
                        End With
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Zeroes matrix and adds the bar stiffness of every segment lying in this plane element, active
    ''' at this stage and not yielded, mapped to the element's degrees of freedom through the shape
    ''' functions at the segment's two ends.
    ''' </summary>
    Public Sub AssembleElements(ByRef element As Integer, ByRef matrix As Double(,), ByRef stage As Integer)
        ' bar is 4x4 for the two segment ends, and mapped is sized for 16 degrees of freedom, so
        ' matrix must not have bounds above 16.
        Dim bar As Double(,) = New Double(4, 4) {}
        Dim mapped As Double(,) = New Double(16, 16) {}
        Dim idx, row, col As Integer
        ' With no matching segment, the element gets an all-zero matrix.
        Array.Clear(matrix, 0, matrix.Length)
        For idx = 1 To UBound(Segments)
            If Segments(idx).PlaneElem = element And Segments(idx).Stage <= stage And Not Segments(idx).Yielded Then
                BuildBarStiffness(Segments(idx).YoungModulus, Segments(idx).area, Segments(idx).lung, Segments(idx).Beta, bar)
                ' Modes 1 and 2 use the triangle mapping (linear and quadratic), and 3 and 4 go to
                ' the quadrilateral routines.
                Select Case SolverState.Mode
                    Case 1, 2
                        BuildTriangleMatrices(bar, mapped, element, Segments(idx).X1, Segments(idx).Y1, Segments(idx).X2Coordinate, Segments(idx).Y2Coordinate)
                    Case 3
                        BuildQuad4Matrices(bar, mapped, element, Segments(idx).X1, Segments(idx).Y1, Segments(idx).X2Coordinate, Segments(idx).Y2Coordinate)
                    Case 4
                        BuildQuad8Matrices(bar, mapped, element, Segments(idx).X1, Segments(idx).Y1, Segments(idx).X2Coordinate, Segments(idx).Y2Coordinate)
                End Select
                ' Only the part of mapped within matrix's bounds is added, so matrix must be sized
                ' to the element's degree-of-freedom count.
                For row = 1 To UBound(matrix, 1)
                    For col = 1 To UBound(matrix, 2)
                        matrix(row, col) += mapped(row, col)
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Triangle counterpart of BuildQuad4Matrices: the area coordinates of (x1, y1) and (x2, y2) in
    ''' element elementIndex give the shape matrix N (rows 1-2 the first point, rows 3-4 the second;
    ''' linear for Mode 1, quadratic for Mode 2), and result = N transposed * sourceMatrix * N.
    ''' </summary>
    Public Sub BuildTriangleMatrices(ByRef sourceMatrix As Double(,), ByRef result As Double(,), ByRef elementIndex As Integer, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        Dim xn(3), yn(3), shapeValues(6) As Double
        ' Mode 1 uses 3 nodes (6 degrees of freedom), and any other mode uses 6 nodes (12).
        Dim nodeCount As Integer = If(SolverState.Mode = 1, 3, 6)
        Dim dofCount As Integer = 2 * nodeCount
        Dim shapeMatrix As Double(,) = New Double(4, dofCount) {}
        Dim transposed As Double(,) = New Double(dofCount, 4) {}
        Dim product As Double(,) = New Double(dofCount, 4) {}
        Dim px, py, xi, eta, zeta, denominator As Double
        Dim point, k, four As Integer
        ' Only the three corner nodes give geometry, so even in the six-node case the area
        ' coordinates are those of the straight triangle through them.
        For k = 1 To 3
            xn(k) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(k)).XCoordinate
            yn(k) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(k)).YCoordinate
        Next
        ' This is the negative of twice the signed area; the matching sign flip in the numerators
        ' below cancels it.
        denominator = -xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1)
        For point = 0 To 1
            px = If(point = 0, x1, x2)
            py = If(point = 0, y1, y2)
            ' xi, eta and zeta are the area coordinates of corner nodes 1, 2 and 3, each equal to
            ' 1 at its own node. For example, corners (0,0), (1,0), (0,1) give denominator -1, and
            ' the point (0.25, 0.25) gets xi = 0.5, eta = 0.25 and zeta = 0.25.
            xi = (-yn(2) * px + xn(3) * yn(2) + yn(3) * px + xn(2) * py - xn(2) * yn(3) - xn(3) * py) / denominator
            eta = (yn(1) * px - xn(3) * yn(1) - yn(3) * px - xn(1) * py + xn(1) * yn(3) + xn(3) * py) / denominator
            zeta = 1 - xi - eta
            If nodeCount = 3 Then
                shapeValues(1) = xi : shapeValues(2) = eta : shapeValues(3) = zeta
            Else
                ' Corner functions are L(2L - 1), and midside nodes 4, 5 and 6 sit between corners
                ' 1-2, 2-3 and 3-1.
                shapeValues(1) = xi * (2 * xi - 1) : shapeValues(2) = eta * (2 * eta - 1) : shapeValues(3) = zeta * (2 * zeta - 1)
                shapeValues(4) = 4 * xi * eta : shapeValues(5) = 4 * eta * zeta : shapeValues(6) = 4 * zeta * xi
            End If
            For k = 1 To nodeCount
                ' Each node's value goes to x column 2k-1 in the point's first row and to y column
                ' 2k in its second row. The bar's (u, v) at each end is therefore the interpolated
                ' element displacement.
                shapeMatrix(2 * point + 1, 2 * k - 1) = shapeValues(k)
                shapeMatrix(2 * point + 2, 2 * k) = shapeValues(k)
            Next
        Next
        four = 4
        ' N is 4 x dofCount, so transposed and product are dofCount x 4 and result is dofCount x
        ' dofCount, for example 6 x 6 in Mode 1.
        FiniteElementMath.CopyTransposedMatrix(transposed, shapeMatrix, four, dofCount)
        FiniteElementMath.MultiplyMatrices(transposed, sourceMatrix, product, dofCount, four, four)
        FiniteElementMath.MultiplyMatrices(product, shapeMatrix, result, dofCount, four, dofCount)
    End Sub

End Module
