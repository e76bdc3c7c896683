' Interpolates nodal values at the two end points of every segment that lies in a plane element,
' then passes them to the load or residual routines. For each segment, both end points are mapped
' from global x,y into the local coordinates of the host element. The shape functions for the
' element family chosen by SolverState.Mode are evaluated there and stacked into a four-row
' interpolation matrix: x and y at the first end, then at the second. That matrix is multiplied
' once by values read from ModelData.MatrixB for the given stage and once by the passed
' displacement vector. The two 4-by-1 results go to UpdateSegmentLoads or ComputeSegmentResiduals,
' depending on calcMode, so Segments, ModelData.Nodes, ModelData.Elements and MatrixB must be
' filled before the call.
Partial Module ElementShapeFunctions
    ''' <summary>
    ''' Walks Segments from index 1 and, for each one, produces previous and current x,y values at
    ''' both segment ends. stage selects a pair of MatrixB columns, and displacements is read at
    ''' 2n-1 and 2n for node n. loads and residuals are only forwarded here; the callees are the
    ''' ones that receive them. residuals is forwarded only when calcMode is not 1, so it may be
    ''' omitted when calcMode is 1. A SolverState.Mode outside 1 to 4 matches no Case, and every
    ''' segment is then skipped.
    ''' </summary>
    Public Sub BuildElementMatrices(ByRef stage As Integer, ByRef displacements As Double(), ByRef loads As Double(,), ByRef calcMode As Integer, Optional ByRef residuals As Double(,) = Nothing)
        ' Build shape functions for 2D elements
        Dim dofOffset As Short
        ' prevNodal and currNodal hold two entries per element node. nMat has four rows: x and y
        ' at the first end, then x and y at the second. prevAtPoint and currAtPoint receive the
        ' four interpolated values. All of these are resized for each segment to fit the node
        ' count of the element family.
        Dim prevNodal, currNodal, prevAtPoint, currAtPoint, shapeN As Double(,)
        Dim xn, yn As Double()
        ' xi and eta are the local coordinates of the first (suffix 1) and second (suffix 2)
        ' segment end; px and py hold the matching global coordinates.
        Dim xi2, xi1, eta1, eta2, px2, px1, py1, py2 As Double
        Dim zaehlplane, j As Short
        Dim nMat As Double(,)
        ' Coefficients of qa*eta^2 + qb*eta + qc = 0, the equation whose root gives the local eta
        ' of a point inside a quadrilateral.
        Dim qb, qa, qc As Double
        ' Sums of corner coordinates used by the quadrilateral cases, so that the bilinear map
        ' reads 4x = sx0 + sx2*xi + sx1*eta + sx3*xi*eta, and likewise for y with the sy terms.
        Dim sy2, sy0, sx2, sx0, sx1, sx3, sy1, sy3 As Double
        ' The two candidate solutions of that quadratic; the one lying in [-1, 1] is wanted.
        Dim root1, root2 As Double
        Dim row, col As Short

        ' Index 0 of Segments is never visited, so an array holding only index 0 runs no
        ' iteration. The counter is a Short, so an upper bound above 32767 would overflow it.
        For zaehlplane = 1 To UBound(Segments)
            ' j is reset to 1 for each segment and passed unchanged to whichever callee runs.
            j = 1
            ' The shape functions in each branch show the family: 1 is a three-node triangle, 2 a
            ' six-node triangle, 3 a four-node quadrilateral and 4 an eight-node quadrilateral.
            ' The same mode applies to every segment in one call.
            Select Case SolverState.Mode
                Case 1
                    ' Three-node triangle: two interpolated rows per segment end across six nodal
                    ' entries (x,y for three nodes). Index 0 of each dimension is left unused.
                    ReDim nMat(4, 6)
                    ReDim prevAtPoint(4, 1)
                    ReDim currAtPoint(4, 1)
                    ReDim prevNodal(6, 1)
                    ReDim currNodal(6, 1)
                    ReDim shapeN(2, 3)
                    ReDim xn(3)
                    ReDim yn(3)
                    ' Corner coordinates come from the nodes of the segment's host element
                    ' PlaneElem, in the element's own node order, which the shape function
                    ' numbering below relies on.
                    xn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).XCoordinate
                    yn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).YCoordinate
                    xn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).XCoordinate
                    yn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).YCoordinate
                    xn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).XCoordinate
                    yn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).YCoordinate
                    ' First and second segment ends in global coordinates. The resulting local
                    ' coordinates fall inside the element only when the point lies in it.
                    px1 = Segments(zaehlplane).X1
                    py1 = Segments(zaehlplane).Y1
                    px2 = Segments(zaehlplane).X2Coordinate
                    py2 = Segments(zaehlplane).Y2Coordinate

                    ' Area coordinate of the first end for node 1. Numerator and denominator are
                    ' both negated doubled areas (sub-triangle and whole element), so their ratio
                    ' is the area fraction. Example: nodes (0,0), (1,0), (0,1) and point
                    ' (0.25,0.25) give a denominator of -1 and a numerator of -0.5, so xi1 = 0.5.
                    ' Collinear nodes make the denominator zero, and the Double division then
                    ' yields infinity or NaN.
                    xi1 = (-yn(2) * px1 + xn(3) * yn(2) + yn(3) * px1 + xn(2) * py1 - xn(2) * yn(3) - xn(3) * py1) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))
                    ' Area coordinate for node 2 with the same denominator. In the example above
                    ' the numerator is -0.25, so eta1 = 0.25, and node 3 then gets 1 - 0.5 - 0.25
                    ' = 0.25.
                    eta1 = (yn(1) * px1 - xn(3) * yn(1) - yn(3) * px1 - xn(1) * py1 + xn(1) * yn(3) + xn(3) * py1) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))

                    ' For the linear triangle the shape functions are the three area coordinates
                    ' themselves, which by construction sum to one.
                    shapeN(1, 1) = xi1
                    shapeN(1, 2) = eta1
                    shapeN(1, 3) = 1 - xi1 - eta1

                    ' Rows 1 and 2 interpolate x and y at the first end. Odd columns pick each
                    ' node's x entry and even columns its y entry, matching the interleaved layout
                    ' of prevNodal and currNodal.
                    nMat(1, 1) = shapeN(1, 1)
                    nMat(1, 2) = 0
                    nMat(1, 3) = shapeN(1, 2)
                    nMat(1, 4) = 0
                    nMat(1, 5) = shapeN(1, 3)
                    nMat(1, 6) = 0
                    nMat(2, 1) = 0
                    nMat(2, 2) = shapeN(1, 1)
                    nMat(2, 3) = 0
                    nMat(2, 4) = shapeN(1, 2)
                    nMat(2, 5) = 0
                    nMat(2, 6) = shapeN(1, 3)

                    ' The second segment end is mapped with the same formulas and fills the second
                    ' row of shapeN.
                    xi2 = (-yn(2) * px2 + xn(3) * yn(2) + yn(3) * px2 + xn(2) * py2 - xn(2) * yn(3) - xn(3) * py2) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))
                    eta2 = (yn(1) * px2 - xn(3) * yn(1) - yn(3) * px2 - xn(1) * py2 + xn(1) * yn(3) + xn(3) * py2) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))

                    shapeN(2, 1) = xi2
                    shapeN(2, 2) = eta2
                    shapeN(2, 3) = 1 - xi2 - eta2

                    ' Rows 3 and 4 repeat the layout for the second end, so a single
                    ' multiplication yields values at both points.
                    nMat(3, 1) = shapeN(2, 1)
                    nMat(3, 2) = 0
                    nMat(3, 3) = shapeN(2, 2)
                    nMat(3, 4) = 0
                    nMat(3, 5) = shapeN(2, 3)
                    nMat(3, 6) = 0
                    nMat(4, 1) = 0
                    nMat(4, 2) = shapeN(2, 1)
                    nMat(4, 3) = 0
                    nMat(4, 4) = shapeN(2, 2)
                    nMat(4, 5) = 0
                    nMat(4, 6) = shapeN(2, 3)

                    ' Each stage owns two adjacent MatrixB columns: stage 1 uses columns 1 and 2,
                    ' and stage 3 uses columns 5 and 6.
                    dofOffset = 2 * stage - 2

                    ' In this case the MatrixB row is the element's node number plus one, and the
                    ' column comes from dofOffset. The converted number is divided by 100 before
                    ' use.
                    prevNodal(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) + 1, 1 + dofOffset)) / 100
                    prevNodal(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) + 1, 2 + dofOffset)) / 100
                    prevNodal(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) + 1, 1 + dofOffset)) / 100
                    prevNodal(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) + 1, 2 + dofOffset)) / 100
                    prevNodal(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) + 1, 1 + dofOffset)) / 100
                    prevNodal(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) + 1, 2 + dofOffset)) / 100

                    ' Node n occupies displacements(2n-1) for x and displacements(2n) for y, so
                    ' node 5 reads entries 9 and 10.
                    currNodal(1, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) - 1)
                    currNodal(2, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1))
                    currNodal(3, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) - 1)
                    currNodal(4, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2))
                    currNodal(5, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) - 1)
                    currNodal(6, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3))

                    ' nMat is 4 by 6 and the nodal column is 6 by 1, so the four-row result holds
                    ' x and y at the first end, then at the second. This is done once for the
                    ' stored stage values and once for the current displacements.
                    FiniteElementMath.MultiplyMatrices(nMat, prevNodal, prevAtPoint, 4, 6, 1)
                    FiniteElementMath.MultiplyMatrices(nMat, currNodal, currAtPoint, 4, 6, 1)

                    ' calcMode 1 sends the point values to UpdateSegmentLoads; any other value
                    ' sends them, together with residuals, to ComputeSegmentResiduals.
                    If calcMode = 1 Then
                        UpdateSegmentLoads(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads)
                    Else
                        ComputeSegmentResiduals(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads, residuals)
                    End If

                ' Six-node triangle: local coordinates come from the same area-coordinate mapping
                ' as case 1, but quadratic shape functions over six nodes give twelve nodal
                ' entries.
                Case 2
                    ReDim nMat(4, 12)
                    ReDim prevAtPoint(4, 1)
                    ReDim prevNodal(12, 1)
                    ReDim currAtPoint(4, 1)
                    ReDim currNodal(12, 1)
                    ReDim shapeN(2, 6)
                    ReDim xn(3)
                    ReDim yn(3)
                    ' Only nodes 1 to 3 supply geometry; nodes 4 to 6 enter only through the shape
                    ' functions and the nodal values.
                    xn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).XCoordinate
                    yn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).YCoordinate
                    xn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).XCoordinate
                    yn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).YCoordinate
                    xn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).XCoordinate
                    yn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).YCoordinate
                    px1 = Segments(zaehlplane).X1
                    py1 = Segments(zaehlplane).Y1
                    px2 = Segments(zaehlplane).X2Coordinate
                    py2 = Segments(zaehlplane).Y2Coordinate

                    ' The corner area coordinates are computed exactly as in the linear triangle.
                    xi1 = (-yn(2) * px1 + xn(3) * yn(2) + yn(3) * px1 + xn(2) * py1 - xn(2) * yn(3) - xn(3) * py1) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))
                    eta1 = (yn(1) * px1 - xn(3) * yn(1) - yn(3) * px1 - xn(1) * py1 + xn(1) * yn(3) + xn(3) * py1) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))

                    ' Corner functions L(2L-1) are 1 at their own corner and 0 at the other
                    ' corners and at the midside points. Midside functions 4*La*Lb reach 1 halfway
                    ' between two corners. Example: at xi1 = 0.5, eta1 = 0.5 the third coordinate
                    ' is 0, all three corner functions give 0, and node 4 gives 4*0.5*0.5 = 1.
                    shapeN(1, 1) = xi1 * (2 * xi1 - 1)
                    shapeN(1, 2) = eta1 * (2 * eta1 - 1)
                    shapeN(1, 3) = (1 - xi1 - eta1) * (2 * (1 - xi1 - eta1) - 1)
                    shapeN(1, 4) = 4 * xi1 * eta1
                    shapeN(1, 5) = 4 * eta1 * (1 - xi1 - eta1)
                    shapeN(1, 6) = 4 * (1 - xi1 - eta1) * xi1

                    ' Twelve columns interleave x and y for six nodes. The zeros are written
                    ' explicitly so that x rows ignore y entries and y rows ignore x entries.
                    nMat(1, 1) = shapeN(1, 1)
                    nMat(1, 2) = 0
                    nMat(1, 3) = shapeN(1, 2)
                    nMat(1, 4) = 0
                    nMat(1, 5) = shapeN(1, 3)
                    nMat(1, 6) = 0
                    nMat(1, 7) = shapeN(1, 4)
                    nMat(1, 8) = 0
                    nMat(1, 9) = shapeN(1, 5)
                    nMat(1, 10) = 0
                    nMat(1, 11) = shapeN(1, 6)
                    nMat(1, 12) = 0
                    nMat(2, 1) = 0
                    nMat(2, 2) = shapeN(1, 1)
                    nMat(2, 3) = 0
                    nMat(2, 4) = shapeN(1, 2)
                    nMat(2, 5) = 0
                    nMat(2, 6) = shapeN(1, 3)
                    nMat(2, 7) = 0
                    nMat(2, 8) = shapeN(1, 4)
                    nMat(2, 9) = 0
                    nMat(2, 10) = shapeN(1, 5)
                    nMat(2, 11) = 0
                    nMat(2, 12) = shapeN(1, 6)

                    ' The second end is mapped to area coordinates the same way.
                    xi2 = (-yn(2) * px2 + xn(3) * yn(2) + yn(3) * px2 + xn(2) * py2 - xn(2) * yn(3) - xn(3) * py2) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))
                    eta2 = (yn(1) * px2 - xn(3) * yn(1) - yn(3) * px2 - xn(1) * py2 + xn(1) * yn(3) + xn(3) * py2) / (-xn(1) * yn(2) + xn(1) * yn(3) + xn(3) * yn(2) + xn(2) * yn(1) - xn(2) * yn(3) - xn(3) * yn(1))

                    ' Quadratic functions at the second end feed rows 3 and 4 below.
                    shapeN(2, 1) = xi2 * (2 * xi2 - 1)
                    shapeN(2, 2) = eta2 * (2 * eta2 - 1)
                    shapeN(2, 3) = (1 - xi2 - eta2) * (2 * (1 - xi2 - eta2) - 1)
                    shapeN(2, 4) = 4 * xi2 * eta2
                    shapeN(2, 5) = 4 * eta2 * (1 - xi2 - eta2)
                    shapeN(2, 6) = 4 * (1 - xi2 - eta2) * xi2

                    nMat(3, 1) = shapeN(2, 1)
                    nMat(3, 2) = 0
                    nMat(3, 3) = shapeN(2, 2)
                    nMat(3, 4) = 0
                    nMat(3, 5) = shapeN(2, 3)
                    nMat(3, 6) = 0
                    nMat(3, 7) = shapeN(2, 4)
                    nMat(3, 8) = 0
                    nMat(3, 9) = shapeN(2, 5)
                    nMat(3, 10) = 0
                    nMat(3, 11) = shapeN(2, 6)
                    nMat(3, 12) = 0
                    nMat(4, 1) = 0
                    nMat(4, 2) = shapeN(2, 1)
                    nMat(4, 3) = 0
                    nMat(4, 4) = shapeN(2, 2)
                    nMat(4, 5) = 0
                    nMat(4, 6) = shapeN(2, 3)
                    nMat(4, 7) = 0
                    nMat(4, 8) = shapeN(2, 4)
                    nMat(4, 9) = 0
                    nMat(4, 10) = shapeN(2, 5)
                    nMat(4, 11) = 0
                    nMat(4, 12) = shapeN(2, 6)

                    ' Same two-column stage offset as in case 1.
                    dofOffset = 2 * stage - 2

                    ' From this case on, the MatrixB row is the node's Name plus one, rather than
                    ' the element node number used in case 1.
                    prevNodal(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6)).Name + 1, 2 + dofOffset)) / 100

                    ' Current values are still indexed by the element node number, not by Name.
                    currNodal(1, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) - 1)
                    currNodal(2, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1))
                    currNodal(3, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) - 1)
                    currNodal(4, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2))
                    currNodal(5, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) - 1)
                    currNodal(6, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3))
                    currNodal(7, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4) - 1)
                    currNodal(8, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4))
                    currNodal(9, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5) - 1)
                    currNodal(10, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5))
                    currNodal(11, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6) - 1)
                    currNodal(12, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6))

                    ' A 4 by 12 matrix times a 12 by 1 column gives the four point values for both
                    ' ends.
                    FiniteElementMath.MultiplyMatrices(nMat, prevNodal, prevAtPoint, 4, 12, 1)
                    FiniteElementMath.MultiplyMatrices(nMat, currNodal, currAtPoint, 4, 12, 1)

                    ' The same calcMode dispatch as the linear triangle.
                    If calcMode = 1 Then
                        UpdateSegmentLoads(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads)
                    Else
                        ComputeSegmentResiduals(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads, residuals)
                    End If

                ' Four-node quadrilateral: the bilinear map cannot be inverted by a single ratio
                ' as the triangle's can. eta is therefore found from a quadratic, and xi is then
                ' back-substituted.
                Case 3
                    ReDim nMat(4, 8)
                    ReDim prevAtPoint(4, 1)
                    ReDim prevNodal(8, 1)
                    ReDim currAtPoint(4, 1)
                    ReDim currNodal(8, 1)
                    ReDim shapeN(2, 4)
                    ReDim xn(4)
                    ReDim yn(4)
                    ' The bilinear shape functions below place node 1 at local (-1,-1), node 2 at
                    ' (1,-1), node 3 at (1,1) and node 4 at (-1,1), so the corners must be stored
                    ' in that sequence.
                    xn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).XCoordinate
                    yn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).YCoordinate
                    xn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).XCoordinate
                    yn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).YCoordinate
                    xn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).XCoordinate
                    yn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).YCoordinate
                    xn(4) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).XCoordinate
                    yn(4) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).YCoordinate
                    px1 = Segments(zaehlplane).X1
                    py1 = Segments(zaehlplane).Y1
                    px2 = Segments(zaehlplane).X2Coordinate
                    py2 = Segments(zaehlplane).Y2Coordinate

                    'Parameter
                    sx0 = xn(1) + xn(2) + xn(3) + xn(4)
                    ' sx2 and sy2 multiply xi, sx1 and sy1 multiply eta, sx3 and sy3 multiply
                    ' xi*eta, and sx0 and sy0 are constants. Example: a square with nodes (-1,-1),
                    ' (1,-1), (1,1), (-1,1) gives sx0 = 0, sx1 = 0, sx2 = 4, sx3 = 0 and sy0 = 0,
                    ' sy1 = 4, sy2 = 0, sy3 = 0.
                    sx1 = -xn(1) - xn(2) + xn(3) + xn(4)
                    sx2 = -xn(1) + xn(2) + xn(3) - xn(4)
                    sx3 = xn(1) - xn(2) + xn(3) - xn(4)
                    sy0 = yn(1) + yn(2) + yn(3) + yn(4)
                    sy1 = -yn(1) - yn(2) + yn(3) + yn(4)
                    sy2 = -yn(1) + yn(2) + yn(3) - yn(4)
                    sy3 = yn(1) - yn(2) + yn(3) - yn(4)

                    ' Eliminating xi from the x and y equations leaves qa*eta^2 + qb*eta + qc = 0.
                    ' qa depends only on the corners and is zero whenever sx3*sy1 equals sy3*sx1,
                    ' as for a parallelogram. For the square above, qa = 0, qb = 16 and qc =
                    ' -16*py1.
                    qa = sx3 * sy1 - sy3 * sx1
                    qb = sy0 * sx3 + sx2 * sy1 - sx1 * sy2 + 4 * px1 * sy3 - sx0 * sy3 - 4 * py1 * sx3
                    qc = sy0 * sx2 + 4 * sy2 * px1 - sy2 * sx0 - 4 * py1 * sx2

                    ' For a true quadratic the root inside [-1, 1] is taken; if root1 falls
                    ' outside, root2 is used without a range check. A negative discriminant makes
                    ' Math.Sqrt return NaN, and that NaN carries into eta1.
                    If qa <> 0 Then
                        root1 = (-qb + Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        root2 = (-qb - Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        If root1 >= -1 And root1 <= 1 Then
                            eta1 = root1
                        Else
                            eta1 = root2
                        End If
                    End If
                    ' Near-zero qa reduces the equation to qb*eta + qc = 0. This test runs after
                    ' the quadratic branch, so for a tiny nonzero qa the linear value replaces the
                    ' chosen root. In the square example, eta1 = 16*py1/16 = py1.
                    If Math.Abs(qa) < 0.0000000001 Then
                        eta1 = -qc / qb
                    End If
                    ' xi follows from the x equation once eta is known; for the square, xi1 =
                    ' 4*px1/4 = px1. The division has no guard for sx2 + eta1*sx3 being zero.
                    xi1 = (4 * px1 - (sx0 + eta1 * sx1)) / (sx2 + eta1 * sx3)

                    ' Bilinear functions, each 1 at its own corner and 0 at the other three; at
                    ' the centre, xi = eta = 0, each equals 0.25.
                    shapeN(1, 1) = 0.25 * (1 - xi1) * (1 - eta1)
                    shapeN(1, 2) = 0.25 * (1 + xi1) * (1 - eta1)
                    shapeN(1, 3) = 0.25 * (1 + xi1) * (1 + eta1)
                    shapeN(1, 4) = 0.25 * (1 - xi1) * (1 + eta1)

                    ' Eight columns interleave x and y for four nodes, with explicit zeros in
                    ' between.
                    nMat(1, 1) = shapeN(1, 1)
                    nMat(1, 2) = 0
                    nMat(1, 3) = shapeN(1, 2)
                    nMat(1, 4) = 0
                    nMat(1, 5) = shapeN(1, 3)
                    nMat(1, 6) = 0
                    nMat(1, 7) = shapeN(1, 4)
                    nMat(1, 8) = 0
                    nMat(2, 1) = 0
                    nMat(2, 2) = shapeN(1, 1)
                    nMat(2, 3) = 0
                    nMat(2, 4) = shapeN(1, 2)
                    nMat(2, 5) = 0
                    nMat(2, 6) = shapeN(1, 3)
                    nMat(2, 7) = 0
                    nMat(2, 8) = shapeN(1, 4)

                    ' qa repeats the earlier value because it depends only on the corners; qb and
                    ' qc now use the second end.
                    qa = sx3 * sy1 - sy3 * sx1
                    qb = sy0 * sx3 + sx2 * sy1 - sx1 * sy2 + 4 * px2 * sy3 - sx0 * sy3 - 4 * py2 * sx3
                    qc = sy0 * sx2 + 4 * sy2 * px2 - sy2 * sx0 - 4 * py2 * sx2
                    ' Here the roots are computed before qa is tested. When qa is zero the
                    ' division yields non-finite values, which the linear solution below then
                    ' replaces.
                    root1 = (-qb + Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                    root2 = (-qb - Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)

                    If qa <> 0 Then
                        If root1 >= -1 And root1 <= 1 Then
                            eta2 = root1
                        Else
                            eta2 = root2
                        End If
                    End If
                    ' Linear fallback for the second end, which again takes precedence over the
                    ' quadratic choice when qa is tiny.
                    If Math.Abs(qa) < 0.0000000001 Then
                        eta2 = -qc / qb
                    End If
                    ' Back-substitution gives xi for the second end.
                    xi2 = (4 * px2 - (sx0 + eta2 * sx1)) / (sx2 + eta2 * sx3)

                    ' Bilinear values at the second end feed rows 3 and 4.
                    shapeN(2, 1) = 0.25 * (1 - xi2) * (1 - eta2)
                    shapeN(2, 2) = 0.25 * (1 + xi2) * (1 - eta2)
                    shapeN(2, 3) = 0.25 * (1 + xi2) * (1 + eta2)
                    shapeN(2, 4) = 0.25 * (1 - xi2) * (1 + eta2)

                    nMat(3, 1) = shapeN(2, 1)
                    nMat(3, 2) = 0
                    nMat(3, 3) = shapeN(2, 2)
                    nMat(3, 4) = 0
                    nMat(3, 5) = shapeN(2, 3)
                    nMat(3, 6) = 0
                    nMat(3, 7) = shapeN(2, 4)
                    nMat(3, 8) = 0
                    nMat(4, 1) = 0
                    nMat(4, 2) = shapeN(2, 1)
                    nMat(4, 3) = 0
                    nMat(4, 4) = shapeN(2, 2)
                    nMat(4, 5) = 0
                    nMat(4, 6) = shapeN(2, 3)
                    nMat(4, 7) = 0
                    nMat(4, 8) = shapeN(2, 4)

                    dofOffset = 2 * stage - 2

                    ' Previous values of the four corners, with rows taken from each node's Name
                    ' plus one as in case 2.
                    prevNodal(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 2 + dofOffset)) / 100

                    ' Current displacements of the four corners, indexed by element node number.
                    currNodal(1, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) - 1)
                    currNodal(2, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1))
                    currNodal(3, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) - 1)
                    currNodal(4, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2))
                    currNodal(5, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) - 1)
                    currNodal(6, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3))
                    currNodal(7, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4) - 1)
                    currNodal(8, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4))

                    ' A 4 by 8 matrix times an 8 by 1 column gives x and y at both ends.
                    FiniteElementMath.MultiplyMatrices(nMat, prevNodal, prevAtPoint, 4, 8, 1)
                    FiniteElementMath.MultiplyMatrices(nMat, currNodal, currAtPoint, 4, 8, 1)

                    ' The same calcMode dispatch as the other cases.
                    If calcMode = 1 Then
                        UpdateSegmentLoads(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads)
                    Else
                        ComputeSegmentResiduals(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads, residuals)
                    End If

                ' Eight-node quadrilateral: local coordinates come from the same bilinear inverse
                ' map over the four corners, while the shape functions and nodal values span all
                ' eight nodes.
                Case 4
                    ReDim nMat(4, 16)
                    ReDim prevAtPoint(4, 1)
                    ReDim prevNodal(16, 1)
                    ReDim currAtPoint(4, 1)
                    ReDim currNodal(16, 1)
                    ReDim shapeN(2, 8)
                    ReDim xn(4)
                    ReDim yn(4)

                    ' Only corners 1 to 4 supply coordinates; the positions of the midside nodes 5
                    ' to 8 do not enter the mapping.
                    xn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).XCoordinate
                    yn(1) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).YCoordinate
                    xn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).XCoordinate
                    yn(2) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).YCoordinate
                    xn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).XCoordinate
                    yn(3) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).YCoordinate
                    xn(4) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).XCoordinate
                    yn(4) = ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).YCoordinate
                    px1 = Segments(zaehlplane).X1
                    py1 = Segments(zaehlplane).Y1
                    px2 = Segments(zaehlplane).X2Coordinate
                    py2 = Segments(zaehlplane).Y2Coordinate

                    'Parameter
                    sx0 = xn(1) + xn(2) + xn(3) + xn(4)
                    sx1 = -xn(1) - xn(2) + xn(3) + xn(4)
                    sx2 = -xn(1) + xn(2) + xn(3) - xn(4)
                    sx3 = xn(1) - xn(2) + xn(3) - xn(4)
                    sy0 = yn(1) + yn(2) + yn(3) + yn(4)
                    sy1 = -yn(1) - yn(2) + yn(3) + yn(4)
                    sy2 = -yn(1) + yn(2) + yn(3) - yn(4)
                    sy3 = yn(1) - yn(2) + yn(3) - yn(4)

                    ' The assignments below write only alternate columns in each row, so all other
                    ' cells must be zero; this loop sets all 64 cells (index 0 excluded) first.
                    For row = 1 To 4
                        For col = 1 To 16
                            nMat(row, col) = 0
                        Next
                    Next

                    qa = sx3 * sy1 - sy3 * sx1
                    qb = sy0 * sx3 + sx2 * sy1 - sx1 * sy2 + 4 * px1 * sy3 - sx0 * sy3 - 4 * py1 * sx3
                    qc = sy0 * sx2 + 4 * sy2 * px1 - sy2 * sx0 - 4 * py1 * sx2

                    ' Unlike the four-node case, the quadratic and linear branches here exclude
                    ' each other and are chosen by comparing |qa| with 1e-10.
                    If Math.Abs(qa) > 0.0000000001 Then
                        root1 = (-qb + Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        root2 = (-qb - Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        If root1 >= -1 And root1 <= 1 Then
                            eta1 = root1
                        Else
                            eta1 = root2
                        End If
                    ElseIf Math.Abs(qa) < 0.0000000001 Then
                        eta1 = -qc / qb
                    End If
                    ' xi is back-substituted from the x equation, as in the four-node case.
                    xi1 = (4 * px1 - (sx0 + eta1 * sx1)) / (sx2 + eta1 * sx3)

                    ' Serendipity functions: corners 1 to 4 sit at (-1,-1), (1,-1), (1,1), (-1,1),
                    ' and midside nodes 5 to 8 lie on the edges eta = -1, xi = 1, eta = 1, xi =
                    ' -1. At corner 1, where xi = eta = -1, the first function gives
                    ' 0.25*2*(-2)*(-1) = 1. At the centre each corner function gives -0.25 and
                    ' each midside function 0.5, which sum to one.
                    shapeN(1, 1) = 0.25 * (1 - xi1) * (eta1 - 1) * (1 + xi1 + eta1)
                    shapeN(1, 2) = 0.25 * (1 + xi1) * (eta1 - 1) * (1 - xi1 + eta1)
                    shapeN(1, 3) = 0.25 * (1 + xi1) * (eta1 + 1) * (-1 + xi1 + eta1)
                    shapeN(1, 4) = 0.25 * (xi1 - 1) * (eta1 + 1) * (xi1 - eta1 + 1)
                    shapeN(1, 5) = 0.5 * (1 - eta1) * (1 - xi1 ^ 2)
                    shapeN(1, 6) = 0.5 * (1 + xi1) * (1 - eta1 ^ 2)
                    shapeN(1, 7) = 0.5 * (1 + eta1) * (1 - xi1 ^ 2)
                    shapeN(1, 8) = 0.5 * (1 - xi1) * (1 - eta1 ^ 2)

                    ' Only the nonzero entries are set: x rows use odd columns and y rows use even
                    ' columns.
                    nMat(1, 1) = shapeN(1, 1)
                    nMat(1, 3) = shapeN(1, 2)
                    nMat(1, 5) = shapeN(1, 3)
                    nMat(1, 7) = shapeN(1, 4)
                    nMat(1, 9) = shapeN(1, 5)
                    nMat(1, 11) = shapeN(1, 6)
                    nMat(1, 13) = shapeN(1, 7)
                    nMat(1, 15) = shapeN(1, 8)
                    nMat(2, 2) = shapeN(1, 1)
                    nMat(2, 4) = shapeN(1, 2)
                    nMat(2, 6) = shapeN(1, 3)
                    nMat(2, 8) = shapeN(1, 4)
                    nMat(2, 10) = shapeN(1, 5)
                    nMat(2, 12) = shapeN(1, 6)
                    nMat(2, 14) = shapeN(1, 7)
                    nMat(2, 16) = shapeN(1, 8)

                    ' For the second end the same quadratic is rebuilt with px2 and py2.
                    qa = sx3 * sy1 - sy3 * sx1
                    qb = sy0 * sx3 + sx2 * sy1 - sx1 * sy2 + 4 * px2 * sy3 - sx0 * sy3 - 4 * py2 * sx3
                    qc = sy0 * sx2 + 4 * sy2 * px2 - sy2 * sx0 - 4 * py2 * sx2

                    If Math.Abs(qa) > 0.0000000001 Then
                        root1 = (-qb + Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        root2 = (-qb - Math.Sqrt(qb ^ 2 - 4 * qa * qc)) / (2 * qa)
                        If root1 >= -1 And root1 <= 1 Then
                            eta2 = root1
                        Else
                            eta2 = root2
                        End If
                    ElseIf Math.Abs(qa) < 0.0000000001 Then
                        eta2 = -qc / qb
                    End If
                    xi2 = (4 * px2 - (sx0 + eta2 * sx1)) / (sx2 + eta2 * sx3)

                    ' Serendipity values at the second end feed rows 3 and 4.
                    shapeN(2, 1) = 0.25 * (1 - xi2) * (eta2 - 1) * (1 + xi2 + eta2)
                    shapeN(2, 2) = 0.25 * (1 + xi2) * (eta2 - 1) * (1 - xi2 + eta2)
                    shapeN(2, 3) = 0.25 * (1 + xi2) * (eta2 + 1) * (-1 + xi2 + eta2)
                    shapeN(2, 4) = 0.25 * (xi2 - 1) * (eta2 + 1) * (xi2 - eta2 + 1)
                    shapeN(2, 5) = 0.5 * (1 - eta2) * (1 - xi2 ^ 2)
                    shapeN(2, 6) = 0.5 * (1 + xi2) * (1 - eta2 ^ 2)
                    shapeN(2, 7) = 0.5 * (1 + eta2) * (1 - xi2 ^ 2)
                    shapeN(2, 8) = 0.5 * (1 - xi2) * (1 - eta2 ^ 2)

                    nMat(3, 1) = shapeN(2, 1)
                    nMat(3, 3) = shapeN(2, 2)
                    nMat(3, 5) = shapeN(2, 3)
                    nMat(3, 7) = shapeN(2, 4)
                    nMat(3, 9) = shapeN(2, 5)
                    nMat(3, 11) = shapeN(2, 6)
                    nMat(3, 13) = shapeN(2, 7)
                    nMat(3, 15) = shapeN(2, 8)
                    nMat(4, 2) = shapeN(2, 1)
                    nMat(4, 4) = shapeN(2, 2)
                    nMat(4, 6) = shapeN(2, 3)
                    nMat(4, 8) = shapeN(2, 4)
                    nMat(4, 10) = shapeN(2, 5)
                    nMat(4, 12) = shapeN(2, 6)
                    nMat(4, 14) = shapeN(2, 7)
                    nMat(4, 16) = shapeN(2, 8)

                    dofOffset = 2 * stage - 2

                    ' Sixteen previous values, two per node for eight nodes, with rows from Name
                    ' plus one and columns from the stage offset.
                    prevNodal(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(13, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(7)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(14, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(7)).Name + 1, 2 + dofOffset)) / 100
                    prevNodal(15, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(8)).Name + 1, 1 + dofOffset)) / 100
                    prevNodal(16, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Nodes(ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(8)).Name + 1, 2 + dofOffset)) / 100

                    ' Sixteen current values, with node n read at 2n-1 for x and 2n for y.
                    currNodal(1, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1) - 1)
                    currNodal(2, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(1))
                    currNodal(3, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2) - 1)
                    currNodal(4, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(2))
                    currNodal(5, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3) - 1)
                    currNodal(6, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(3))
                    currNodal(7, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4) - 1)
                    currNodal(8, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(4))
                    currNodal(9, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5) - 1)
                    currNodal(10, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(5))
                    currNodal(11, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6) - 1)
                    currNodal(12, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(6))
                    currNodal(13, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(7) - 1)
                    currNodal(14, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(7))
                    currNodal(15, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(8) - 1)
                    currNodal(16, 1) = displacements(2 * ModelData.Elements(Segments(zaehlplane).PlaneElem).Nodes(8))

                    ' A 4 by 16 matrix times a 16 by 1 column gives x and y at both ends.
                    FiniteElementMath.MultiplyMatrices(nMat, prevNodal, prevAtPoint, 4, 16, 1)
                    FiniteElementMath.MultiplyMatrices(nMat, currNodal, currAtPoint, 4, 16, 1)

                    ' The Select has no Case Else, so this dispatch is reached only for modes 1 to
                    ' 4.
                    If calcMode = 1 Then
                        UpdateSegmentLoads(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads)
                    Else
                        ComputeSegmentResiduals(prevAtPoint, stage, zaehlplane, j, currAtPoint, loads, residuals)
                    End If
            End Select
        Next
    End Sub
End Module
