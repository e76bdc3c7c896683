' Converts values given at the two end points of a segment into values at the degrees of freedom
' of the plane element that holds the segment, weighted by that element's shape functions. For the
' segment picked by index, the code reads the element's node coordinates and the segment's end
' points. It maps each end point into the element's local coordinates and evaluates the shape
' functions there. The shape values are packed into a 4-row interpolation matrix, whose transpose
' is multiplied by pointValues to fill nodalValues. SolverState.Mode selects the element: 3-node
' or 6-node triangle, or 4-node or 8-node quadrilateral.
Partial Module ElementSolver

    ''' <summary>
    ''' Only nodalValues is written, through MultiplyMatrices; index and pointValues are left
    ''' unchanged despite ByRef. Rows 1 and 2 of pointValues pair with the segment's first end point
    ''' and rows 3 and 4 with its second, matching the interpolation rows built below. Arrays are
    ''' used from index 1, and slot 0 stays unused.
    ''' </summary>
    Public Sub ComputeShapeMatrices(ByRef index As Integer, ByRef pointValues(,) As Double, ByRef nodalValues(,) As Double)
        ' The narrowing to Short raises an OverflowException for an index outside the Short range,
        ' unless integer overflow checks are turned off.
        Dim elem As Short = index
        ' A Mode outside 1 to 4 matches no case, so nodalValues keeps whatever it held before the
        ' call.
        Select Case SolverState.Mode
            ' Linear triangle: the shape functions are the area coordinates L1, L2 and L3 = 1 - L1
            ' - L2, with two columns per node, so six columns in all.
            Case 1
                Dim interp(4, 6) As Double
                Dim interpT(6, 4) As Double
                Dim shape(2, 3) As Double
                Dim nodeX(3) As Double
                Dim nodeY(3) As Double
                Dim x0 As Double
                Dim y0 As Double
                Dim x1 As Double
                Dim y1 As Double
                Dim firstL1 As Double
                Dim firstL2 As Double
                Dim secondL1 As Double
                Dim secondL2 As Double
                ' Each coordinate is reached as segment, then PlaneElem, then the element's node
                ' number, then the node record; only the element's first three nodes are read.
                nodeX(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).XCoordinate
                nodeY(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).YCoordinate
                nodeX(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).XCoordinate
                nodeY(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).YCoordinate
                nodeX(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).XCoordinate
                nodeY(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).YCoordinate
                x0 = ElementShapeFunctions.Segments(elem).X1
                y0 = ElementShapeFunctions.Segments(elem).Y1
                x1 = ElementShapeFunctions.Segments(elem).X2Coordinate
                y1 = ElementShapeFunctions.Segments(elem).Y2Coordinate
                ' Cramer's rule for the area coordinates. The shared denominator is minus twice
                ' the signed area, and the numerators carry the same sign, so node winding does
                ' not change the result. Example: nodes (0,0), (1,0), (0,1) and point (0.25, 0.25)
                ' give denominator -1 and L1 numerator -0.5, so L1 = 0.5; L2 comes out as 0.25 and
                ' L3 as 0.25. Collinear nodes make the denominator zero, and the Double division
                ' then yields infinity or NaN instead of throwing.
                firstL1 = (-nodeY(2) * x0 + nodeX(3) * nodeY(2) + nodeY(3) * x0 + nodeX(2) * y0 - nodeX(2) * nodeY(3) - nodeX(3) * y0) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                firstL2 = (nodeY(1) * x0 - nodeX(3) * nodeY(1) - nodeY(3) * x0 - nodeX(1) * y0 + nodeX(1) * nodeY(3) + nodeX(3) * y0) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                ' The third value is derived from the other two, so the three shape values always
                ' sum to 1.
                shape(1, 1) = firstL1
                shape(1, 2) = firstL2
                shape(1, 3) = 1 - firstL1 - firstL2
                ' Node k owns columns 2k-1 and 2k. Row 1 writes the odd column and row 2 the even
                ' one, so the two components never mix.
                interp(1, 1) = shape(1, 1)
                interp(1, 2) = 0
                interp(1, 3) = shape(1, 2)
                interp(1, 4) = 0
                interp(1, 5) = shape(1, 3)
                interp(1, 6) = 0
                interp(2, 1) = 0
                interp(2, 2) = shape(1, 1)
                interp(2, 3) = 0
                interp(2, 4) = shape(1, 2)
                interp(2, 5) = 0
                interp(2, 6) = shape(1, 3)
                ' The same formulas for the second end point fill shape row 2 and interp rows 3
                ' and 4.
                secondL1 = (-nodeY(2) * x1 + nodeX(3) * nodeY(2) + nodeY(3) * x1 + nodeX(2) * y1 - nodeX(2) * nodeY(3) - nodeX(3) * y1) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                secondL2 = (nodeY(1) * x1 - nodeX(3) * nodeY(1) - nodeY(3) * x1 - nodeX(1) * y1 + nodeX(1) * nodeY(3) + nodeX(3) * y1) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                shape(2, 1) = secondL1
                shape(2, 2) = secondL2
                shape(2, 3) = 1 - secondL1 - secondL2
                interp(3, 1) = shape(2, 1)
                interp(3, 2) = 0
                interp(3, 3) = shape(2, 2)
                interp(3, 4) = 0
                interp(3, 5) = shape(2, 3)
                interp(3, 6) = 0
                interp(4, 1) = 0
                interp(4, 2) = shape(2, 1)
                interp(4, 3) = 0
                interp(4, 4) = shape(2, 2)
                interp(4, 5) = 0
                interp(4, 6) = shape(2, 3)
                ' The transpose sends point values to nodes: node k's first entry becomes
                ' N_k(first point)*pointValues(1) + N_k(second point)*pointValues(3). Take shape
                ' values 0.5, 0.25, 0.25 at the first point, with pointValues(1) = 10 and
                ' pointValues(3) = 0. Nodes 1 to 3 then get 5, 2.5 and 2.5, which preserves the
                ' total of 10.
                FiniteElementMath.CopyTransposedMatrix(interpT, interp, 4, 6)
                FiniteElementMath.MultiplyMatrices(interpT, pointValues, nodalValues, 6, 4, 1)
            ' Quadratic triangle with six nodes and twelve columns. The point is still located
            ' with the three corner nodes through the linear area coordinates.
            Case 2
                Dim interp(4, 12) As Double
                Dim interpT(12, 4) As Double
                Dim shape(2, 6) As Double
                Dim nodeX(3) As Double
                Dim nodeY(3) As Double
                Dim x0 As Double
                Dim y0 As Double
                Dim x1 As Double
                Dim y1 As Double
                Dim firstL1 As Double
                Dim firstL2 As Double
                Dim secondL1 As Double
                Dim secondL2 As Double
                nodeX(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).XCoordinate
                nodeY(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).YCoordinate
                nodeX(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).XCoordinate
                nodeY(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).YCoordinate
                nodeX(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).XCoordinate
                nodeY(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).YCoordinate
                x0 = ElementShapeFunctions.Segments(elem).X1
                y0 = ElementShapeFunctions.Segments(elem).Y1
                x1 = ElementShapeFunctions.Segments(elem).X2Coordinate
                y1 = ElementShapeFunctions.Segments(elem).Y2Coordinate
                firstL1 = (-nodeY(2) * x0 + nodeX(3) * nodeY(2) + nodeY(3) * x0 + nodeX(2) * y0 - nodeX(2) * nodeY(3) - nodeX(3) * y0) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                firstL2 = (nodeY(1) * x0 - nodeX(3) * nodeY(1) - nodeY(3) * x0 - nodeX(1) * y0 + nodeX(1) * nodeY(3) + nodeX(3) * y0) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                ' Corner functions L(2L - 1) are 1 at their own corner and 0 at the other five
                ' nodes. For L = (0.5, 0.25, 0.25) they give 0, -0.125 and -0.125.
                shape(1, 1) = firstL1 * (2 * firstL1 - 1)
                shape(1, 2) = firstL2 * (2 * firstL2 - 1)
                shape(1, 3) = (1 - firstL1 - firstL2) * (2 * (1 - firstL1 - firstL2) - 1)
                ' The 4*Li*Lj functions reach 1 midway between corners i and j, which puts nodes
                ' 4, 5 and 6 on edges 1-2, 2-3 and 3-1. The example gives 0.5, 0.25 and 0.5, so
                ' all six values sum to 1.
                shape(1, 4) = 4 * firstL1 * firstL2
                shape(1, 5) = 4 * firstL2 * (1 - firstL1 - firstL2)
                shape(1, 6) = 4 * (1 - firstL1 - firstL2) * firstL1
                interp(1, 1) = shape(1, 1)
                interp(1, 2) = 0
                interp(1, 3) = shape(1, 2)
                interp(1, 4) = 0
                interp(1, 5) = shape(1, 3)
                interp(1, 6) = 0
                interp(1, 7) = shape(1, 4)
                interp(1, 8) = 0
                interp(1, 9) = shape(1, 5)
                interp(1, 10) = 0
                interp(1, 11) = shape(1, 6)
                interp(1, 12) = 0
                interp(2, 1) = 0
                interp(2, 2) = shape(1, 1)
                interp(2, 3) = 0
                interp(2, 4) = shape(1, 2)
                interp(2, 5) = 0
                interp(2, 6) = shape(1, 3)
                interp(2, 7) = 0
                interp(2, 8) = shape(1, 4)
                interp(2, 9) = 0
                interp(2, 10) = shape(1, 5)
                interp(2, 11) = 0
                interp(2, 12) = shape(1, 6)
                secondL1 = (-nodeY(2) * x1 + nodeX(3) * nodeY(2) + nodeY(3) * x1 + nodeX(2) * y1 - nodeX(2) * nodeY(3) - nodeX(3) * y1) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                secondL2 = (nodeY(1) * x1 - nodeX(3) * nodeY(1) - nodeY(3) * x1 - nodeX(1) * y1 + nodeX(1) * nodeY(3) + nodeX(3) * y1) / (-nodeX(1) * nodeY(2) + nodeX(1) * nodeY(3) + nodeX(3) * nodeY(2) + nodeX(2) * nodeY(1) - nodeX(2) * nodeY(3) - nodeX(3) * nodeY(1))
                shape(2, 1) = secondL1 * (2 * secondL1 - 1)
                shape(2, 2) = secondL2 * (2 * secondL2 - 1)
                shape(2, 3) = (1 - secondL1 - secondL2) * (2 * (1 - secondL1 - secondL2) - 1)
                shape(2, 4) = 4 * secondL1 * secondL2
                shape(2, 5) = 4 * secondL2 * (1 - secondL1 - secondL2)
                shape(2, 6) = 4 * (1 - secondL1 - secondL2) * secondL1
                interp(3, 1) = shape(2, 1)
                interp(3, 2) = 0
                interp(3, 3) = shape(2, 2)
                interp(3, 4) = 0
                interp(3, 5) = shape(2, 3)
                interp(3, 6) = 0
                interp(3, 7) = shape(2, 4)
                interp(3, 8) = 0
                interp(3, 9) = shape(2, 5)
                interp(3, 10) = 0
                interp(3, 11) = shape(2, 6)
                interp(3, 12) = 0
                interp(4, 1) = 0
                interp(4, 2) = shape(2, 1)
                interp(4, 3) = 0
                interp(4, 4) = shape(2, 2)
                interp(4, 5) = 0
                interp(4, 6) = shape(2, 3)
                interp(4, 7) = 0
                interp(4, 8) = shape(2, 4)
                interp(4, 9) = 0
                interp(4, 10) = shape(2, 5)
                interp(4, 11) = 0
                interp(4, 12) = shape(2, 6)
                ' Transpose and product as in the linear case, now over 12 nodal entries.
                FiniteElementMath.CopyTransposedMatrix(interpT, interp, 4, 12)
                FiniteElementMath.MultiplyMatrices(interpT, pointValues, nodalValues, 12, 4, 1)
            ' Bilinear quadrilateral. Its map has no closed-form inverse, so each end point's (xi,
            ' eta) is found by solving a quadratic in eta and then a linear equation in xi.
            Case 3
                Dim interp(4, 8) As Double
                Dim interpT(8, 4) As Double
                Dim shape(2, 4) As Double
                Dim nodeX(4) As Double
                Dim nodeY(4) As Double
                Dim x0 As Double
                Dim y0 As Double
                Dim x1 As Double
                Dim y1 As Double
                nodeX(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).XCoordinate
                nodeY(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).YCoordinate
                nodeX(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).XCoordinate
                nodeY(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).YCoordinate
                nodeX(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).XCoordinate
                nodeY(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).YCoordinate
                nodeX(4) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(4)).XCoordinate
                nodeY(4) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(4)).YCoordinate
                x0 = ElementShapeFunctions.Segments(elem).X1
                y0 = ElementShapeFunctions.Segments(elem).Y1
                x1 = ElementShapeFunctions.Segments(elem).X2Coordinate
                y1 = ElementShapeFunctions.Segments(elem).Y2Coordinate
                ' In the bilinear map, 4x = term1 + xi*term3 + eta*term2 + xi*eta*term4, with
                ' nodes 1 to 4 at (xi, eta) = (-1,-1), (1,-1), (1,1) and (-1,1).
                Dim term1 = nodeX(1) + nodeX(2) + nodeX(3) + nodeX(4)
                Dim term2 = -nodeX(1) - nodeX(2) + nodeX(3) + nodeX(4)
                Dim term3 = -nodeX(1) + nodeX(2) + nodeX(3) - nodeX(4)
                Dim term4 = nodeX(1) - nodeX(2) + nodeX(3) - nodeX(4)
                ' The same coefficients for y: 4y = term5 + xi*term7 + eta*term6 + xi*eta*term8.
                Dim term5 = nodeY(1) + nodeY(2) + nodeY(3) + nodeY(4)
                Dim term6 = -nodeY(1) - nodeY(2) + nodeY(3) + nodeY(4)
                Dim term7 = -nodeY(1) + nodeY(2) + nodeY(3) - nodeY(4)
                Dim term8 = nodeY(1) - nodeY(2) + nodeY(3) - nodeY(4)
                ' Solving the x equation for xi and substituting it into the y equation leaves
                ' Au*eta^2 + Bu*eta + Cu = 0. For the unit square (0,0), (1,0), (1,1), (0,1), the
                ' terms are 2, 0, 2, 0, 2, 2, 0, 0, which gives Au = 0, Bu = 4 and Cu = 4 - 8*y0.
                Dim Au = term4 * term6 - term8 * term2
                Dim Bu = term5 * term4 + term3 * term6 - term2 * term7 + 4 * x0 * term8 - term1 * term8 - 4 * y0 * term4
                Dim Cu = term5 * term3 + 4 * term7 * x0 - term7 * term1 - 4 * y0 * term3
                Dim root1 As Double
                Dim root2 As Double
                Dim xi0 As Double
                Dim eta0 As Double
                Dim xi1 As Double
                Dim eta1 As Double
                ' root1 is kept when it lies in the reference range -1..1; otherwise root2 is used
                ' without its own range check. A negative discriminant makes Math.Sqrt return NaN,
                ' and eta0 then becomes NaN.
                If Au <> 0 Then
                    root1 = (-Bu + Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    root2 = (-Bu - Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    eta0 = If(root1 >= -1 And root1 <= 1, root1, root2)
                End If
                ' This test runs after the quadratic branch, so a nonzero Au below 1e-10 replaces
                ' the root choice with the linear solution. Any parallelogram, such as the unit
                ' square, has Au exactly 0. Example: the point (0.5, 0.25) gives eta0 = -(4 - 2)/4
                ' = -0.5.
                If Math.Abs(Au) < 0.0000000001 Then
                    eta0 = -Cu / Bu
                End If
                ' Back-substitution into the x equation. For the unit-square example, xi0 = (2 -
                ' 2)/2 = 0. A zero denominator yields infinity or NaN rather than an exception.
                xi0 = (4 * x0 - (term1 + eta0 * term2)) / (term3 + eta0 * term4)
                ' At (0, -0.5) the four bilinear values are 0.375, 0.375, 0.125 and 0.125.
                shape(1, 1) = 0.25 * (1 - xi0) * (1 - eta0)
                shape(1, 2) = 0.25 * (1 + xi0) * (1 - eta0)
                shape(1, 3) = 0.25 * (1 + xi0) * (1 + eta0)
                shape(1, 4) = 0.25 * (1 - xi0) * (1 + eta0)
                interp(1, 1) = shape(1, 1)
                interp(1, 2) = 0
                interp(1, 3) = shape(1, 2)
                interp(1, 4) = 0
                interp(1, 5) = shape(1, 3)
                interp(1, 6) = 0
                interp(1, 7) = shape(1, 4)
                interp(1, 8) = 0
                interp(2, 1) = 0
                interp(2, 2) = shape(1, 1)
                interp(2, 3) = 0
                interp(2, 4) = shape(1, 2)
                interp(2, 5) = 0
                interp(2, 6) = shape(1, 3)
                interp(2, 7) = 0
                interp(2, 8) = shape(1, 4)
                ' Au depends only on the nodes, so it comes out the same again; Bu and Cu change
                ' with the second point.
                Au = term4 * term6 - term8 * term2
                Bu = term5 * term4 + term3 * term6 - term2 * term7 + 4 * x1 * term8 - term1 * term8 - 4 * y1 * term4
                Cu = term5 * term3 + 4 * term7 * x1 - term7 * term1 - 4 * y1 * term3
                ' Here the roots are computed before Au is tested. When Au is 0 these divisions
                ' give non-finite Doubles, which the statements below do not use.
                root1 = (-Bu + Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                root2 = (-Bu - Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                If Au <> 0 Then eta1 = If(root1 >= -1 And root1 <= 1, root1, root2)
                ' As for the first point, an |Au| below 1e-10 overrides the quadratic choice with
                ' the linear one.
                If Math.Abs(Au) < 0.0000000001 Then
                    eta1 = -Cu / Bu
                End If
                xi1 = (4 * x1 - (term1 + eta1 * term2)) / (term3 + eta1 * term4)
                shape(2, 1) = 0.25 * (1 - xi1) * (1 - eta1)
                shape(2, 2) = 0.25 * (1 + xi1) * (1 - eta1)
                shape(2, 3) = 0.25 * (1 + xi1) * (1 + eta1)
                shape(2, 4) = 0.25 * (1 - xi1) * (1 + eta1)
                interp(3, 1) = shape(2, 1)
                interp(3, 2) = 0
                interp(3, 3) = shape(2, 2)
                interp(3, 4) = 0
                interp(3, 5) = shape(2, 3)
                interp(3, 6) = 0
                interp(3, 7) = shape(2, 4)
                interp(3, 8) = 0
                interp(4, 1) = 0
                interp(4, 2) = shape(2, 1)
                interp(4, 3) = 0
                interp(4, 4) = shape(2, 2)
                interp(4, 5) = 0
                interp(4, 6) = shape(2, 3)
                interp(4, 7) = 0
                interp(4, 8) = shape(2, 4)
                ' Transpose and product over 8 nodal entries.
                FiniteElementMath.CopyTransposedMatrix(interpT, interp, 4, 8)
                FiniteElementMath.MultiplyMatrices(interpT, pointValues, nodalValues, 8, 4, 1)
            ' Eight-node quadrilateral with corners 1 to 4 and mid-side nodes 5 to 8. The end
            ' points are located with the same bilinear inverse as the four-node case.
            Case 4
                Dim interp(4, 16) As Double
                Dim interpT(16, 4) As Double
                Dim shape(2, 8) As Double
                ' Only indices 1 to 4 are filled, so mid-side node coordinates never affect where
                ' the points are located.
                Dim nodeX(4) As Double
                Dim nodeY(4) As Double
                Dim x0 As Double
                Dim y0 As Double
                Dim x1 As Double
                Dim y1 As Double
                nodeX(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).XCoordinate
                nodeY(1) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(1)).YCoordinate
                nodeX(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).XCoordinate
                nodeY(2) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(2)).YCoordinate
                nodeX(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).XCoordinate
                nodeY(3) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(3)).YCoordinate
                nodeX(4) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(4)).XCoordinate
                nodeY(4) = ModelData.Nodes(ModelData.Elements(ElementShapeFunctions.Segments(elem).PlaneElem).Nodes(4)).YCoordinate
                x0 = ElementShapeFunctions.Segments(elem).X1
                y0 = ElementShapeFunctions.Segments(elem).Y1
                x1 = ElementShapeFunctions.Segments(elem).X2Coordinate
                y1 = ElementShapeFunctions.Segments(elem).Y2Coordinate
                Dim term1 = nodeX(1) + nodeX(2) + nodeX(3) + nodeX(4)
                Dim term2 = -nodeX(1) - nodeX(2) + nodeX(3) + nodeX(4)
                Dim term3 = -nodeX(1) + nodeX(2) + nodeX(3) - nodeX(4)
                Dim term4 = nodeX(1) - nodeX(2) + nodeX(3) - nodeX(4)
                Dim term5 = nodeY(1) + nodeY(2) + nodeY(3) + nodeY(4)
                Dim term6 = -nodeY(1) - nodeY(2) + nodeY(3) + nodeY(4)
                Dim term7 = -nodeY(1) + nodeY(2) + nodeY(3) - nodeY(4)
                Dim term8 = nodeY(1) - nodeY(2) + nodeY(3) - nodeY(4)
                Dim root1 As Double
                Dim root2 As Double
                Dim xi0 As Double
                Dim eta0 As Double
                Dim xi1 As Double
                Dim eta1 As Double
                ' Only the nonzero entries are assigned further down, and every other entry relies
                ' on the zeros written here.
                For i As Short = 1 To 4
                    For j As Short = 1 To 16
                        interp(i, j) = 0
                    Next
                Next
                Dim Au = term4 * term6 - term8 * term2
                Dim Bu = term5 * term4 + term3 * term6 - term2 * term7 + 4 * x0 * term8 - term1 * term8 - 4 * y0 * term4
                Dim Cu = term5 * term3 + 4 * term7 * x0 - term7 * term1 - 4 * y0 * term3
                ' These branches exclude each other. At |Au| exactly 1e-10 neither branch runs,
                ' and eta0 stays at 0.
                If Math.Abs(Au) > 0.0000000001 Then
                    root1 = (-Bu + Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    root2 = (-Bu - Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    eta0 = If(root1 >= -1 And root1 <= 1, root1, root2)
                ElseIf Math.Abs(Au) < 0.0000000001 Then
                    eta0 = -Cu / Bu
                End If
                xi0 = (4 * x0 - (term1 + eta0 * term2)) / (term3 + eta0 * term4)
                ' Each corner function is 1 at its own corner and 0 at the other seven nodes. At
                ' (0, -0.5) all four give -0.1875.
                shape(1, 1) = 0.25 * (1 - xi0) * (eta0 - 1) * (1 + xi0 + eta0)
                shape(1, 2) = 0.25 * (1 + xi0) * (eta0 - 1) * (1 - xi0 + eta0)
                shape(1, 3) = 0.25 * (1 + xi0) * (eta0 + 1) * (-1 + xi0 + eta0)
                shape(1, 4) = 0.25 * (xi0 - 1) * (eta0 + 1) * (xi0 - eta0 + 1)
                ' These are the mid-side nodes on edges eta = -1, xi = 1, eta = 1 and xi = -1. At
                ' (0, -0.5) they give 0.75, 0.375, 0.25 and 0.375, so together with the corners
                ' the total is 1.
                shape(1, 5) = 0.5 * (1 - eta0) * (1 - xi0 ^ 2)
                shape(1, 6) = 0.5 * (1 + xi0) * (1 - eta0 ^ 2)
                shape(1, 7) = 0.5 * (1 + eta0) * (1 - xi0 ^ 2)
                shape(1, 8) = 0.5 * (1 - xi0) * (1 - eta0 ^ 2)
                interp(1, 1) = shape(1, 1)
                interp(1, 3) = shape(1, 2)
                interp(1, 5) = shape(1, 3)
                interp(1, 7) = shape(1, 4)
                interp(1, 9) = shape(1, 5)
                interp(1, 11) = shape(1, 6)
                interp(1, 13) = shape(1, 7)
                interp(1, 15) = shape(1, 8)

                ' The even columns hold the second component, and the odd ones stay zero from the
                ' loop.
                interp(2, 2) = shape(1, 1)
                interp(2, 4) = shape(1, 2)
                interp(2, 6) = shape(1, 3)
                interp(2, 8) = shape(1, 4)
                interp(2, 10) = shape(1, 5)
                interp(2, 12) = shape(1, 6)
                interp(2, 14) = shape(1, 7)
                interp(2, 16) = shape(1, 8)
                Au = term4 * term6 - term8 * term2
                Bu = term5 * term4 + term3 * term6 - term2 * term7 + 4 * x1 * term8 - term1 * term8 - 4 * y1 * term4
                Cu = term5 * term3 + 4 * term7 * x1 - term7 * term1 - 4 * y1 * term3
                ' The same exclusive thresholds as for the first point, so |Au| of exactly 1e-10
                ' leaves eta1 at 0.
                If Math.Abs(Au) > 0.0000000001 Then
                    root1 = (-Bu + Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    root2 = (-Bu - Math.Sqrt(Bu ^ 2 - 4 * Au * Cu)) / (2 * Au)
                    eta1 = If(root1 >= -1 And root1 <= 1, root1, root2)
                ElseIf Math.Abs(Au) < 0.0000000001 Then
                    eta1 = -Cu / Bu
                End If
                xi1 = (4 * x1 - (term1 + eta1 * term2)) / (term3 + eta1 * term4)
                shape(2, 1) = 0.25 * (1 - xi1) * (eta1 - 1) * (1 + xi1 + eta1)
                shape(2, 2) = 0.25 * (1 + xi1) * (eta1 - 1) * (1 - xi1 + eta1)
                shape(2, 3) = 0.25 * (1 + xi1) * (eta1 + 1) * (-1 + xi1 + eta1)
                shape(2, 4) = 0.25 * (xi1 - 1) * (eta1 + 1) * (xi1 - eta1 + 1)
                shape(2, 5) = 0.5 * (1 - eta1) * (1 - xi1 ^ 2)
                shape(2, 6) = 0.5 * (1 + xi1) * (1 - eta1 ^ 2)
                shape(2, 7) = 0.5 * (1 + eta1) * (1 - xi1 ^ 2)
                shape(2, 8) = 0.5 * (1 - xi1) * (1 - eta1 ^ 2)

                interp(3, 1) = shape(2, 1)
                interp(3, 3) = shape(2, 2)
                interp(3, 5) = shape(2, 3)
                interp(3, 7) = shape(2, 4)
                interp(3, 9) = shape(2, 5)
                interp(3, 11) = shape(2, 6)
                interp(3, 13) = shape(2, 7)
                interp(3, 15) = shape(2, 8)
                interp(4, 2) = shape(2, 1)
                interp(4, 4) = shape(2, 2)
                interp(4, 6) = shape(2, 3)
                interp(4, 8) = shape(2, 4)
                interp(4, 10) = shape(2, 5)
                interp(4, 12) = shape(2, 6)
                interp(4, 14) = shape(2, 7)
                interp(4, 16) = shape(2, 8)
                ' Each node's two entries collect its shape-weighted share of both end-point
                ' values, over 16 nodal entries.
                FiniteElementMath.CopyTransposedMatrix(interpT, interp, 4, 16)
                FiniteElementMath.MultiplyMatrices(interpT, pointValues, nodalValues, 16, 4, 1)
        End Select
    End Sub

End Module
