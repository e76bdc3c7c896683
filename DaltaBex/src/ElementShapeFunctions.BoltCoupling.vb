' Builds a coupling matrix that ties two points, one inside each of the two plane elements joined
' by a bolt element, to the nodal degrees of freedom of those elements. The routine picks an
' element family from SolverState.Mode and reads the node coordinates from ModelData through the
' bolt's PlaneElement(1) and PlaneElement(2). For each point it maps the global coordinates back
' to the element's natural coordinates, evaluates the shape functions there, and writes them into
' a 4-row interpolation matrix phi. It then forms GT = phiT · FACT · phi through
' FiniteElementMath. This spreads the caller's 4×4 FACT, which acts on the two components at the
' two points, onto every node of both elements.
Partial Friend Module ElementShapeFunctions
    ''' <summary>
    ''' Point (X1,Y1) is located in PlaneElement(1) of bolt L and (X2,Y2) in PlaneElement(2). GT is
    ''' N×N with N = 4 × nodes per element, which gives 12, 24, 16 or 32 for modes 1 to 4. Any other
    ''' SolverState.Mode matches no Case, so GT is left as passed in. The routine assigns none of
    ''' its parameters itself; GT receives the result of the final multiply call.
    ''' </summary>
    Public Sub ComputeElementMatrices(ByRef FACT(,) As Double, ByRef GT(,) As Double, ByRef L As Integer, ByRef X1 As Double, ByRef Y1 As Double, ByRef X2 As Double, ByRef Y2 As Double)
        Dim vvec(,) As Double
        Dim xi2, xi1, eta1, eta2 As Double
        Dim row, col As Short
        Dim phi(,) As Double
        Dim phiT(,) As Double
        Dim temp(,) As Double
        Dim shapeFn(,) As Double
        Dim uvec(,) As Double
        ' ax0..ax3 and ay0..ay3 are four times the coefficients of the bilinear map x = (ax0 +
        ' ax1·ξ + ax2·η + ax3·ξη)/4 (y likewise). A, B and C are the coefficients of the quadratic
        ' in η that remains once ξ is eliminated.
        Dim ax1, ax0, ax2, ax3, ay1, ay2, ay3, B, A, C, root1, root2, ay0 As Double

        ' Every branch follows the same order: size and clear the arrays, gather the corner
        ' coordinates, invert the point mapping, fill phi, then form the triple product.
        Select Case SolverState.Mode
            ' linear triangle
            Case 1
                ' phi has 4 rows and 2 components × 3 nodes × 2 elements = 12 columns. Index 0 of
                ' each dimension stays unused, because all indexing below starts at 1.
                ReDim phi(4, 12)
                ReDim phiT(12, 4)
                ReDim temp(12, 4)
                ReDim shapeFn(2, 3)
                ' Clears rows 1-4 so that the only nonzero entries are the shape values placed
                ' below. Each row touches only one element's columns, and the rest must stay zero.
                For row = 1 To 4
                    For col = 1 To 12
                        phi(row, col) = 0
                    Next
                Next
                ReDim uvec(3, 2)

                ReDim vvec(3, 2)
                ' Column 1 of uvec and vvec holds the x and y of PlaneElement(1)'s nodes, and
                ' column 2 holds those of PlaneElement(2), in the node order stored in each
                ' element.
                uvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).XCoordinate
                vvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).YCoordinate
                uvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).XCoordinate
                vvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).YCoordinate
                uvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).XCoordinate
                vvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).YCoordinate
                uvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).XCoordinate
                vvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).YCoordinate
                uvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).XCoordinate
                vvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).YCoordinate
                uvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).XCoordinate
                vvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).YCoordinate
                ' ξ1 is the area coordinate of node 1. The denominator is minus twice the signed
                ' triangle area, and the numerator is minus twice the signed area of (P, node 2,
                ' node 3), so the sign cancels for either node orientation. For nodes (0,0),
                ' (1,0), (0,1) and P = (0.25,0.25), the numerator is -0.5 and the denominator -1,
                ' which gives ξ1 = 0.5. A zero-area triangle makes the denominator 0.
                xi1 = (-vvec(2, 1) * X1 + uvec(3, 1) * vvec(2, 1) + vvec(3, 1) * X1 + uvec(2, 1) * Y1 - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * Y1) / (-uvec(1, 1) * vvec(2, 1) + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * vvec(2, 1) + uvec(2, 1) * vvec(1, 1) - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * vvec(1, 1))
                ' η1 is the area coordinate of node 2, the same ratio with node 2 replaced by P.
                ' In the example above it is -0.25 / -1 = 0.25, and the remaining coordinate 1 -
                ' ξ1 - η1 = 0.25 belongs to node 3. A point outside the triangle still yields
                ' values, some of them negative.
                eta1 = (vvec(1, 1) * X1 - uvec(3, 1) * vvec(1, 1) - vvec(3, 1) * X1 - uvec(1, 1) * Y1 + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * Y1) / (-uvec(1, 1) * vvec(2, 1) + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * vvec(2, 1) + uvec(2, 1) * vvec(1, 1) - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * vvec(1, 1))
                ' interpolation functions
                shapeFn(1, 1) = xi1
                shapeFn(1, 2) = eta1
                shapeFn(1, 3) = 1 - xi1 - eta1
                ' Row 1 puts the shape values in odd columns and row 2 in even columns, so columns
                ' 2k-1 and 2k belong to node k of PlaneElement(1).
                phi(1, 1) = shapeFn(1, 1)
                phi(1, 3) = shapeFn(1, 2)
                phi(1, 5) = shapeFn(1, 3)
                phi(2, 2) = shapeFn(1, 1)
                phi(2, 4) = shapeFn(1, 2)
                phi(2, 6) = shapeFn(1, 3)
                ' Same inversion for (X2,Y2), against the three nodes of PlaneElement(2) taken
                ' from column 2 of uvec and vvec.
                xi2 = (-vvec(2, 2) * X2 + uvec(3, 2) * vvec(2, 2) + vvec(3, 2) * X2 + uvec(2, 2) * Y2 - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * Y2) / (-uvec(1, 2) * vvec(2, 2) + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * vvec(2, 2) + uvec(2, 2) * vvec(1, 2) - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * vvec(1, 2))
                eta2 = (vvec(1, 2) * X2 - uvec(3, 2) * vvec(1, 2) - vvec(3, 2) * X2 - uvec(1, 2) * Y2 + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * Y2) / (-uvec(1, 2) * vvec(2, 2) + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * vvec(2, 2) + uvec(2, 2) * vvec(1, 2) - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * vvec(1, 2))
                shapeFn(2, 1) = xi2
                shapeFn(2, 2) = eta2
                shapeFn(2, 3) = 1 - xi2 - eta2
                ' Rows 3 and 4 use columns 7-12, offsetting the second element's nodes by 6 so
                ' that its degrees of freedom follow those of PlaneElement(1) in GT.
                phi(3, 7) = shapeFn(2, 1)
                phi(3, 9) = shapeFn(2, 2)
                phi(3, 11) = shapeFn(2, 3)
                phi(4, 8) = shapeFn(2, 1)
                phi(4, 10) = shapeFn(2, 2)
                phi(4, 12) = shapeFn(2, 3)
                ' phiT receives the 12×4 transpose of phi, used as the left factor of the product.
                Call FiniteElementMath.CopyTransposedMatrix(phiT, phi, 4, 12)
                ' temp = phiT · FACT, a 12×4 matrix times a 4×4 matrix, giving 12×4.
                Call FiniteElementMath.MultiplyMatrices(phiT, FACT, temp, 12, 4, 4)
                ' GT = temp · phi, giving 12×12, and GT is symmetric whenever FACT is. Because phi
                ' is zero outside each element's column block, the FACT entries linking rows 1-2
                ' with rows 3-4 are the only source of the cross-element blocks of GT.
                Call FiniteElementMath.MultiplyMatrices(temp, phi, GT, 12, 4, 12)

            ' quadratic triangle
            Case 2
                ' Six nodes per element give 24 columns, and nodes 4-6 follow the three corners in
                ' each element's node list.
                ReDim phi(4, 24)
                ReDim phiT(24, 4)
                ReDim temp(24, 4)
                ReDim shapeFn(2, 6)
                For row = 1 To 4
                    For col = 1 To 24
                        phi(row, col) = 0
                    Next
                Next
                ReDim uvec(3, 2)

                ReDim vvec(3, 2)
                uvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).XCoordinate
                vvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).YCoordinate
                uvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).XCoordinate
                vvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).YCoordinate
                uvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).XCoordinate
                vvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).YCoordinate
                uvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).XCoordinate
                vvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).YCoordinate
                uvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).XCoordinate
                vvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).YCoordinate
                uvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).XCoordinate
                vvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).YCoordinate
                ' Only the first three nodes feed the inverse mapping, using the linear-triangle
                ' formula, so the midside nodes do not affect where the point lands.
                xi1 = (-vvec(2, 1) * X1 + uvec(3, 1) * vvec(2, 1) + vvec(3, 1) * X1 + uvec(2, 1) * Y1 - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * Y1) / (-uvec(1, 1) * vvec(2, 1) + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * vvec(2, 1) + uvec(2, 1) * vvec(1, 1) - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * vvec(1, 1))
                eta1 = (vvec(1, 1) * X1 - uvec(3, 1) * vvec(1, 1) - vvec(3, 1) * X1 - uvec(1, 1) * Y1 + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * Y1) / (-uvec(1, 1) * vvec(2, 1) + uvec(1, 1) * vvec(3, 1) + uvec(3, 1) * vvec(2, 1) + uvec(2, 1) * vvec(1, 1) - uvec(2, 1) * vvec(3, 1) - uvec(3, 1) * vvec(1, 1))
                ' interpolation functions
                shapeFn(1, 1) = xi1 * (2 * xi1 - 1)
                shapeFn(1, 2) = eta1 * (2 * eta1 - 1)
                shapeFn(1, 3) = (1 - xi1 - eta1) * (2 * (1 - xi1 - eta1) - 1)
                ' Each corner function L(2L-1) is 1 at its own corner and 0 at the other corners
                ' and at all midsides. 4ξη peaks at 1 midway between nodes 1 and 2, the next
                ' function between nodes 2 and 3, and the last between nodes 3 and 1, matching
                ' nodes 4, 5 and 6. At ξ = η = 0.5 the node-4 value is 4·0.5·0.5 = 1 and every
                ' corner value is 0.
                shapeFn(1, 4) = 4 * xi1 * eta1
                shapeFn(1, 5) = 4 * eta1 * (1 - xi1 - eta1)
                shapeFn(1, 6) = 4 * (1 - xi1 - eta1) * xi1
                ' Row 1 takes odd columns 1-11 and row 2 even columns 2-12, two columns for each
                ' of the six nodes of PlaneElement(1).
                phi(1, 1) = shapeFn(1, 1)
                phi(1, 3) = shapeFn(1, 2)
                phi(1, 5) = shapeFn(1, 3)
                phi(1, 7) = shapeFn(1, 4)
                phi(1, 9) = shapeFn(1, 5)
                phi(1, 11) = shapeFn(1, 6)
                phi(2, 2) = shapeFn(1, 1)
                phi(2, 4) = shapeFn(1, 2)
                phi(2, 6) = shapeFn(1, 3)
                phi(2, 8) = shapeFn(1, 4)
                phi(2, 10) = shapeFn(1, 5)
                phi(2, 12) = shapeFn(1, 6)
                ' Point 2 is located from the first three nodes of PlaneElement(2), exactly as
                ' point 1 was.
                xi2 = (-vvec(2, 2) * X2 + uvec(3, 2) * vvec(2, 2) + vvec(3, 2) * X2 + uvec(2, 2) * Y2 - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * Y2) / (-uvec(1, 2) * vvec(2, 2) + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * vvec(2, 2) + uvec(2, 2) * vvec(1, 2) - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * vvec(1, 2))
                eta2 = (vvec(1, 2) * X2 - uvec(3, 2) * vvec(1, 2) - vvec(3, 2) * X2 - uvec(1, 2) * Y2 + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * Y2) / (-uvec(1, 2) * vvec(2, 2) + uvec(1, 2) * vvec(3, 2) + uvec(3, 2) * vvec(2, 2) + uvec(2, 2) * vvec(1, 2) - uvec(2, 2) * vvec(3, 2) - uvec(3, 2) * vvec(1, 2))
                shapeFn(2, 1) = xi2 * (2 * xi2 - 1)
                shapeFn(2, 2) = eta2 * (2 * eta2 - 1)
                shapeFn(2, 3) = (1 - xi2 - eta2) * (2 * (1 - xi2 - eta2) - 1)
                shapeFn(2, 4) = 4 * xi2 * eta2
                shapeFn(2, 5) = 4 * eta2 * (1 - xi2 - eta2)
                shapeFn(2, 6) = 4 * (1 - xi2 - eta2) * xi2
                ' Point 2's entries start at column 13, after the 12 columns of PlaneElement(1).
                phi(3, 13) = shapeFn(2, 1)
                phi(3, 15) = shapeFn(2, 2)
                phi(3, 17) = shapeFn(2, 3)
                phi(3, 19) = shapeFn(2, 4)
                phi(3, 21) = shapeFn(2, 5)
                phi(3, 23) = shapeFn(2, 6)
                phi(4, 14) = shapeFn(2, 1)
                phi(4, 16) = shapeFn(2, 2)
                phi(4, 18) = shapeFn(2, 3)
                phi(4, 20) = shapeFn(2, 4)
                phi(4, 22) = shapeFn(2, 5)
                phi(4, 24) = shapeFn(2, 6)
                ' Same triple product at size 24: temp is 24×4 and GT is 24×24.
                Call FiniteElementMath.CopyTransposedMatrix(phiT, phi, 4, 24)
                Call FiniteElementMath.MultiplyMatrices(phiT, FACT, temp, 24, 4, 4)
                Call FiniteElementMath.MultiplyMatrices(temp, phi, GT, 24, 4, 24)

            ' bilinear quadrilateral
            Case 3
                ' Four nodes per element give 16 columns, and uvec and vvec grow to four rows for
                ' the corners.
                ReDim phi(4, 16)
                ReDim phiT(16, 4)
                ReDim temp(16, 4)
                ReDim shapeFn(2, 4)
                For row = 1 To 4
                    For col = 1 To 16
                        phi(row, col) = 0
                    Next
                Next
                ReDim uvec(4, 2)
                ReDim vvec(4, 2)

                ' The coefficient signs and shape functions below assume the corners are stored in
                ' the order whose natural coordinates are (-1,-1), (1,-1), (1,1), (-1,1).
                uvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).XCoordinate
                vvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).YCoordinate
                uvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).XCoordinate
                vvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).YCoordinate
                uvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).XCoordinate
                vvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).YCoordinate
                uvec(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(4)).XCoordinate
                vvec(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(4)).YCoordinate
                uvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).XCoordinate
                vvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).YCoordinate
                uvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).XCoordinate
                vvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).YCoordinate
                uvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).XCoordinate
                vvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).YCoordinate
                uvec(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(4)).XCoordinate
                vvec(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(4)).YCoordinate

                ' Each coefficient is a signed sum of corner x values chosen so that 4X = ax0 +
                ' ax1·ξ + ax2·η + ax3·ξη. For the unit square (0,0), (1,0), (1,1), (0,1) this
                ' gives ax0 = 2, ax1 = 2, ax2 = 0, ax3 = 0, and ay0 = 2, ay1 = 0, ay2 = 2, ay3 =
                ' 0.
                ax0 = uvec(1, 1) + uvec(2, 1) + uvec(3, 1) + uvec(4, 1)
                ax2 = -uvec(1, 1) - uvec(2, 1) + uvec(3, 1) + uvec(4, 1)
                ax1 = -uvec(1, 1) + uvec(2, 1) + uvec(3, 1) - uvec(4, 1)
                ax3 = uvec(1, 1) - uvec(2, 1) + uvec(3, 1) - uvec(4, 1)
                ay0 = vvec(1, 1) + vvec(2, 1) + vvec(3, 1) + vvec(4, 1)
                ay2 = -vvec(1, 1) - vvec(2, 1) + vvec(3, 1) + vvec(4, 1)
                ay1 = -vvec(1, 1) + vvec(2, 1) + vvec(3, 1) - vvec(4, 1)
                ay3 = vvec(1, 1) - vvec(2, 1) + vvec(3, 1) - vvec(4, 1)
                ' Solving the x equation for ξ and substituting into the y equation leaves A·η² +
                ' B·η + C = 0. For the unit square and P = (0.25, 0.5), the coefficients are A =
                ' 0, B = 4 and C = 0.
                A = ax3 * ay2 - ay3 * ax2
                B = ay0 * ax3 + ax1 * ay2 - ax2 * ay1 + 4 * X1 * ay3 - ax0 * ay3 - 4 * Y1 * ax3
                C = ay0 * ax1 + 4 * ay1 * X1 - ay1 * ax0 - 4 * Y1 * ax1
                ' An A whose size is below the tolerance takes the linear branch, as for a
                ' parallelogram, where ax3 and ay3 vanish.
                If Math.Abs(A) >= 1.0E-10 Then
                    ' Both roots of the quadratic formula are formed. A negative discriminant
                    ' makes Math.Sqrt return NaN, and then both roots are NaN.
                    root1 = (-B + Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    root2 = (-B - Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    ' root1 is kept when it lies in the natural range [-1, 1]; otherwise root2 is
                    ' taken without any range test.
                    If root1 >= -1 And root1 <= 1 Then
                        eta1 = root1
                    Else
                        eta1 = root2
                    End If
                ElseIf Math.Abs(A) < 1.0E-10 Then
                    ' This solves the linear equation B·η + C = 0. In the unit-square example η1 =
                    ' -0/4 = 0, the middle of the element in y. B = 0 here yields an infinite or
                    ' NaN η.
                    eta1 = -C / B
                End If
                ' Back-substitutes η into the x equation. In the unit-square example (4·0.25 - (2
                ' + 0)) / (2 + 0) = -0.5, a quarter of the way across from ξ = -1.
                xi1 = (4 * X1 - (ax0 + eta1 * ax2)) / (ax1 + eta1 * ax3)
                ' interpolation functions
                shapeFn(1, 1) = 0.25 * (1 - xi1) * (1 - eta1)
                ' Each bilinear function is 1 at its own corner and 0 at the other three, and
                ' together they sum to 1. At ξ = -0.5, η = 0 they are 0.375, 0.125, 0.125 and
                ' 0.375 for nodes 1 to 4.
                shapeFn(1, 2) = 0.25 * (1 + xi1) * (1 - eta1)
                shapeFn(1, 3) = 0.25 * (1 + xi1) * (1 + eta1)
                shapeFn(1, 4) = 0.25 * (1 - xi1) * (1 + eta1)
                ' Row 1 uses odd columns 1-7 and row 2 even columns 2-8 for the four corners of
                ' PlaneElement(1).
                phi(1, 1) = shapeFn(1, 1)
                phi(1, 3) = shapeFn(1, 2)
                phi(1, 5) = shapeFn(1, 3)
                phi(1, 7) = shapeFn(1, 4)
                phi(2, 2) = shapeFn(1, 1)
                phi(2, 4) = shapeFn(1, 2)
                phi(2, 6) = shapeFn(1, 3)
                phi(2, 8) = shapeFn(1, 4)

                ' The coefficients are recomputed from column 2 of uvec and vvec, overwriting
                ' those of point 1, so the point-1 block must be complete before this step.
                ax0 = uvec(1, 2) + uvec(2, 2) + uvec(3, 2) + uvec(4, 2)
                ax2 = -uvec(1, 2) - uvec(2, 2) + uvec(3, 2) + uvec(4, 2)
                ax1 = -uvec(1, 2) + uvec(2, 2) + uvec(3, 2) - uvec(4, 2)
                ax3 = uvec(1, 2) - uvec(2, 2) + uvec(3, 2) - uvec(4, 2)
                ay0 = vvec(1, 2) + vvec(2, 2) + vvec(3, 2) + vvec(4, 2)
                ay2 = -vvec(1, 2) - vvec(2, 2) + vvec(3, 2) + vvec(4, 2)
                ay1 = -vvec(1, 2) + vvec(2, 2) + vvec(3, 2) - vvec(4, 2)
                ay3 = vvec(1, 2) - vvec(2, 2) + vvec(3, 2) - vvec(4, 2)
                A = ax3 * ay2 - ay3 * ax2
                B = ay0 * ax3 + ax1 * ay2 - ax2 * ay1 + 4 * X2 * ay3 - ax0 * ay3 - 4 * Y2 * ax3
                C = ay0 * ax1 + 4 * ay1 * X2 - ay1 * ax0 - 4 * Y2 * ax1
                ' η2 uses the same tolerance and the same root choice as η1.
                If Math.Abs(A) >= 1.0E-10 Then
                    root1 = (-B + Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    root2 = (-B - Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    If root1 >= -1 And root1 <= 1 Then
                        eta2 = root1
                    Else
                        eta2 = root2
                    End If
                ElseIf Math.Abs(A) < 1.0E-10 Then
                    eta2 = -C / B
                End If
                ' ξ2 comes from η2 by the same back-substitution, and ax1 + η2·ax3 = 0 would make
                ' the divisor zero.
                xi2 = (4 * X2 - (ax0 + eta2 * ax2)) / (ax1 + eta2 * ax3)
                ' interpolation functions
                shapeFn(2, 1) = 0.25 * (1 - xi2) * (1 - eta2)
                shapeFn(2, 2) = 0.25 * (1 + xi2) * (1 - eta2)
                shapeFn(2, 3) = 0.25 * (1 + xi2) * (1 + eta2)
                shapeFn(2, 4) = 0.25 * (1 - xi2) * (1 + eta2)
                ' Point 2 fills columns 9-16, after the 8 columns of PlaneElement(1).
                phi(3, 9) = shapeFn(2, 1)
                phi(3, 11) = shapeFn(2, 2)
                phi(3, 13) = shapeFn(2, 3)
                phi(3, 15) = shapeFn(2, 4)
                phi(4, 10) = shapeFn(2, 1)
                phi(4, 12) = shapeFn(2, 2)
                phi(4, 14) = shapeFn(2, 3)
                phi(4, 16) = shapeFn(2, 4)

                ' Product at size 16: temp is 16×4 and GT is 16×16.
                Call FiniteElementMath.CopyTransposedMatrix(phiT, phi, 4, 16)
                Call FiniteElementMath.MultiplyMatrices(phiT, FACT, temp, 16, 4, 4)
                Call FiniteElementMath.MultiplyMatrices(temp, phi, GT, 16, 4, 16)

            ' eight-node quadrilateral
            Case 4
                ' Eight nodes per element give 32 columns, yet uvec and vvec keep only four rows,
                ' because only the corner nodes enter the inverse mapping.
                ReDim phi(4, 32)
                ReDim phiT(32, 4)
                ReDim temp(32, 4)
                ReDim shapeFn(2, 8)
                For row = 1 To 4
                    For col = 1 To 32
                        phi(row, col) = 0
                    Next
                Next
                ReDim uvec(4, 2)
                ReDim vvec(4, 2)

                ' Only nodes 1-4 of each element are read, so a point is located as if the element
                ' had straight sides through its corners. The midside nodes affect only the shape
                ' values.
                uvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).XCoordinate
                vvec(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(1)).YCoordinate
                uvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).XCoordinate
                vvec(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(2)).YCoordinate
                uvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).XCoordinate
                vvec(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(3)).YCoordinate
                uvec(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(4)).XCoordinate
                vvec(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(1)).Nodes(4)).YCoordinate
                uvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).XCoordinate
                vvec(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(1)).YCoordinate
                uvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).XCoordinate
                vvec(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(2)).YCoordinate
                uvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).XCoordinate
                vvec(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(3)).YCoordinate
                uvec(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(4)).XCoordinate
                vvec(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(L).PlaneElement(2)).Nodes(4)).YCoordinate

                ' Same bilinear inversion as the four-node case, applied to the corners of
                ' PlaneElement(1).
                ax0 = uvec(1, 1) + uvec(2, 1) + uvec(3, 1) + uvec(4, 1)
                ax2 = -uvec(1, 1) - uvec(2, 1) + uvec(3, 1) + uvec(4, 1)
                ax1 = -uvec(1, 1) + uvec(2, 1) + uvec(3, 1) - uvec(4, 1)
                ax3 = uvec(1, 1) - uvec(2, 1) + uvec(3, 1) - uvec(4, 1)
                ay0 = vvec(1, 1) + vvec(2, 1) + vvec(3, 1) + vvec(4, 1)
                ay2 = -vvec(1, 1) - vvec(2, 1) + vvec(3, 1) + vvec(4, 1)
                ay1 = -vvec(1, 1) + vvec(2, 1) + vvec(3, 1) - vvec(4, 1)
                ay3 = vvec(1, 1) - vvec(2, 1) + vvec(3, 1) - vvec(4, 1)
                A = ax3 * ay2 - ay3 * ax2
                B = ay0 * ax3 + ax1 * ay2 - ax2 * ay1 + 4 * X1 * ay3 - ax0 * ay3 - 4 * Y1 * ax3
                C = ay0 * ax1 + 4 * ay1 * X1 - ay1 * ax0 - 4 * Y1 * ax1
                ' Root selection and the near-zero A fallback match the bilinear branch.
                If Math.Abs(A) >= 1.0E-10 Then
                    root1 = (-B + Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    root2 = (-B - Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    If root1 >= -1 And root1 <= 1 Then
                        eta1 = root1
                    Else
                        eta1 = root2
                    End If
                ElseIf Math.Abs(A) < 1.0E-10 Then
                    eta1 = -C / B
                End If
                xi1 = (4 * X1 - (ax0 + eta1 * ax2)) / (ax1 + eta1 * ax3)
                ' interpolation functions
                shapeFn(1, 1) = 0.25 * (1 - xi1) * (eta1 - 1) * (1 + xi1 + eta1)
                ' Serendipity corner functions: node 1 at (-1,-1) gives 0.25·2·(-2)·(-1) = 1. Each
                ' corner function vanishes at the other corners and at every midside point.
                shapeFn(1, 2) = 0.25 * (1 + xi1) * (eta1 - 1) * (1 - xi1 + eta1)
                shapeFn(1, 3) = 0.25 * (1 + xi1) * (eta1 + 1) * (-1 + xi1 + eta1)
                shapeFn(1, 4) = 0.25 * (xi1 - 1) * (eta1 + 1) * (xi1 - eta1 + 1)
                ' Midside functions belong to node 5 on edge η = -1, node 6 on ξ = 1, node 7 on η
                ' = 1 and node 8 on ξ = -1. At the centre each gives 0.5 while each corner
                ' function gives -0.25, so the eight still sum to 1.
                shapeFn(1, 5) = 0.5 * (1 - eta1) * (1 - Math.Pow(xi1, 2))
                shapeFn(1, 6) = 0.5 * (1 + xi1) * (1 - Math.Pow(eta1, 2))
                shapeFn(1, 7) = 0.5 * (1 + eta1) * (1 - Math.Pow(xi1, 2))
                shapeFn(1, 8) = 0.5 * (1 - xi1) * (1 - Math.Pow(eta1, 2))
                ' Row 1 takes odd columns 1-15 and row 2 even columns 2-16, two columns for each
                ' of the eight nodes of PlaneElement(1).
                phi(1, 1) = shapeFn(1, 1)
                phi(1, 3) = shapeFn(1, 2)
                phi(1, 5) = shapeFn(1, 3)
                phi(1, 7) = shapeFn(1, 4)
                phi(1, 9) = shapeFn(1, 5)
                phi(1, 11) = shapeFn(1, 6)
                phi(1, 13) = shapeFn(1, 7)
                phi(1, 15) = shapeFn(1, 8)
                phi(2, 2) = shapeFn(1, 1)
                phi(2, 4) = shapeFn(1, 2)
                phi(2, 6) = shapeFn(1, 3)
                phi(2, 8) = shapeFn(1, 4)
                phi(2, 10) = shapeFn(1, 5)
                phi(2, 12) = shapeFn(1, 6)
                phi(2, 14) = shapeFn(1, 7)
                phi(2, 16) = shapeFn(1, 8)

                ' Coefficients for PlaneElement(2) overwrite those of PlaneElement(1), which are
                ' no longer needed once rows 1 and 2 of phi are set.
                ax0 = uvec(1, 2) + uvec(2, 2) + uvec(3, 2) + uvec(4, 2)
                ax2 = -uvec(1, 2) - uvec(2, 2) + uvec(3, 2) + uvec(4, 2)
                ax1 = -uvec(1, 2) + uvec(2, 2) + uvec(3, 2) - uvec(4, 2)
                ax3 = uvec(1, 2) - uvec(2, 2) + uvec(3, 2) - uvec(4, 2)
                ay0 = vvec(1, 2) + vvec(2, 2) + vvec(3, 2) + vvec(4, 2)
                ay2 = -vvec(1, 2) - vvec(2, 2) + vvec(3, 2) + vvec(4, 2)
                ay1 = -vvec(1, 2) + vvec(2, 2) + vvec(3, 2) - vvec(4, 2)
                ay3 = vvec(1, 2) - vvec(2, 2) + vvec(3, 2) - vvec(4, 2)
                A = ax3 * ay2 - ay3 * ax2
                B = ay0 * ax3 + ax1 * ay2 - ax2 * ay1 + 4 * X2 * ay3 - ax0 * ay3 - 4 * Y2 * ax3
                C = ay0 * ax1 + 4 * ay1 * X2 - ay1 * ax0 - 4 * Y2 * ax1
                If Math.Abs(A) >= 1.0E-10 Then
                    root1 = (-B + Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    root2 = (-B - Math.Sqrt(Math.Pow(B, 2) - 4 * A * C)) / (2 * A)
                    If root1 >= -1 And root1 <= 1 Then
                        eta2 = root1
                    Else
                        eta2 = root2
                    End If
                ElseIf Math.Abs(A) < 1.0E-10 Then
                    eta2 = -C / B
                End If
                ' ξ2 comes from back-substitution with the same divisor form, ax1 + η2·ax3, as for
                ' point 1.
                xi2 = (4 * X2 - (ax0 + eta2 * ax2)) / (ax1 + eta2 * ax3)
                ' interpolation functions
                shapeFn(2, 1) = 0.25 * (1 - xi2) * (eta2 - 1) * (1 + xi2 + eta2)
                shapeFn(2, 2) = 0.25 * (1 + xi2) * (eta2 - 1) * (1 - xi2 + eta2)
                shapeFn(2, 3) = 0.25 * (1 + xi2) * (eta2 + 1) * (-1 + xi2 + eta2)
                shapeFn(2, 4) = 0.25 * (xi2 - 1) * (eta2 + 1) * (xi2 - eta2 + 1)
                shapeFn(2, 5) = 0.5 * (1 - eta2) * (1 - Math.Pow(xi2, 2))
                shapeFn(2, 6) = 0.5 * (1 + xi2) * (1 - Math.Pow(eta2, 2))
                shapeFn(2, 7) = 0.5 * (1 + eta2) * (1 - Math.Pow(xi2, 2))
                shapeFn(2, 8) = 0.5 * (1 - xi2) * (1 - Math.Pow(eta2, 2))
                ' Point 2 fills columns 17-32, after the 16 columns of PlaneElement(1).
                phi(3, 17) = shapeFn(2, 1)
                phi(3, 19) = shapeFn(2, 2)
                phi(3, 21) = shapeFn(2, 3)
                phi(3, 23) = shapeFn(2, 4)
                phi(3, 25) = shapeFn(2, 5)
                phi(3, 27) = shapeFn(2, 6)
                phi(3, 29) = shapeFn(2, 7)
                phi(3, 31) = shapeFn(2, 8)
                phi(4, 18) = shapeFn(2, 1)
                phi(4, 20) = shapeFn(2, 2)
                phi(4, 22) = shapeFn(2, 3)
                phi(4, 24) = shapeFn(2, 4)
                phi(4, 26) = shapeFn(2, 5)
                phi(4, 28) = shapeFn(2, 6)
                phi(4, 30) = shapeFn(2, 7)
                phi(4, 32) = shapeFn(2, 8)

                ' phiT receives the transpose of the 4×32 phi.
                Call FiniteElementMath.CopyTransposedMatrix(phiT, phi, 4, 32)
                Call FiniteElementMath.MultiplyMatrices(phiT, FACT, temp, 32, 4, 4)
                ' GT ends as 32×32, with PlaneElement(1)'s degrees of freedom in rows and columns
                ' 1-16 and PlaneElement(2)'s in 17-32.
                Call FiniteElementMath.MultiplyMatrices(temp, phi, GT, 32, 4, 32)
        End Select
    End Sub

End Module
