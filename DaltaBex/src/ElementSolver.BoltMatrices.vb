' Maps the two end points of a bolt element into the plane elements that host them, and builds the
' matrix that interpolates each point's x and y displacement from its host element's nodal degrees
' of freedom. For each end, the point's natural coordinates are found by inverting the host
' element's geometry: area coordinates for triangles, and for quadrilaterals a quadratic in eta
' followed by back-substitution for xi. The element's shape functions are evaluated there and
' scattered into a 4-row matrix, with rows 1-2 for the first point and rows 3-4 for the second.
' That matrix is transposed and passed with K and pr to FiniteElementMath.MultiplyMatrices.
' SolverState.Mode picks the element family, and all geometry is read from ModelData, so both must
' be set before the call.
Imports System.Math

Partial Module ElementSolver

#Region "Functions_and_Subroutines"

    'Metoda v RSl
    Public Sub BuildElementMatrices(ByRef l As Integer, ByRef K(,) As Double, ByRef pr(,) As Double)
        ' l indexes ModelData.BoltElements and is only read. End point 1 at (x1, Y1) must lie in
        ' plane element PlaneElement(1), and end point 2 at (x2, Y2) in PlaneElement(2). Arrays
        ' are used from index 1, so index 0 of every ReDim'd array stays zero. px and py hold the
        ' host elements' corner coordinates, J1 holds the shape-function values at the two points,
        ' Nai1 holds the interpolation rows, and Jac holds its transpose.
        Dim px(,), py(,) As Double
        Dim xi2, xi1, eta1, eta2 As Double
        Dim J1(,) As Double
        Dim Jac(,) As Double
        ' CShort raises an OverflowException for an l outside the Short range, before any matrix
        ' work starts.
        Dim npp As Short = CShort(l)
        Dim i, j As Short
        Dim axXi, ax0, axEta, axXiEta, ayXi, ayEta, ayXiEta, qb, qa, qc, root1, root2, x2 As Double
        ' Only entries 1 and 2 of XValues and YValues are read; each pair is one bolt end in
        ' global coordinates.
        Dim x1 As Double = ModelData.BoltElements(npp).XValues(1)
        Dim Y1 As Double = ModelData.BoltElements(npp).YValues(1)
        x2 = ModelData.BoltElements(npp).XValues(2)
        Dim Y2 As Double = ModelData.BoltElements(npp).YValues(2)
        Dim Nai1(,) As Double
        ' Modes 1 to 4 select the triangle or quadrilateral family; any other value matches no
        ' Case, so pr is left exactly as the caller passed it.
        Select Case SolverState.Mode
            Case 1
                ' Mode 1 uses three nodes per host with two degrees of freedom each, so each
                ' element contributes 6 columns and the two hosts together 12.
                ReDim Nai1(4, 12)
                ReDim Jac(12, 4)
                ' Entries not set below must stay zero so that rows 1-2 touch only the first
                ' host's columns and rows 3-4 only the second host's.
                For i = 1 To 4
                    For j = 1 To 12
                        Nai1(i, j) = 0.0#
                    Next
                Next
                ReDim J1(2, 3)
                ReDim px(3, 2)
                ReDim py(3, 2)
                ' The second index of px and py selects the host (1 or 2) and the first index
                ' selects the node within that element's own node list.
                px(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).XCoordinate
                py(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).YCoordinate
                px(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).XCoordinate
                py(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).YCoordinate
                px(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).XCoordinate
                py(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).YCoordinate
                px(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).XCoordinate
                py(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).YCoordinate
                px(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).XCoordinate
                py(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).YCoordinate
                px(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).XCoordinate
                py(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).YCoordinate
                ' xi1 is the area coordinate of node 1: the doubled area of triangle (point, node
                ' 2, node 3) over that of (node 1, node 2, node 3), both with the same sign
                ' convention. Example: nodes (0,0), (1,0), (0,1) and point (0.25,0.25) give
                ' numerator -0.5 over denominator -1, so xi1 = 0.5. A degenerate host with zero
                ' area divides by zero and yields Infinity or NaN.
                xi1 = (-py(2, 1) * x1 + px(3, 1) * py(2, 1) + py(3, 1) * x1 + px(2, 1) * Y1 - px(2, 1) * py(3, 1) - px(3, 1) * Y1) / (-px(1, 1) * py(2, 1) + px(1, 1) * py(3, 1) + px(3, 1) * py(2, 1) + px(2, 1) * py(1, 1) - px(2, 1) * py(3, 1) - px(3, 1) * py(1, 1))
                ' eta1 is the area coordinate of node 2, with the point replacing node 2 in the
                ' determinant; in the example above the numerator is -0.25 and eta1 = 0.25,
                ' matching the point's x-coordinate along edge 1-2.
                eta1 = (py(1, 1) * x1 - px(3, 1) * py(1, 1) - py(3, 1) * x1 - px(1, 1) * Y1 + px(1, 1) * py(3, 1) + px(3, 1) * Y1) / (-px(1, 1) * py(2, 1) + px(1, 1) * py(3, 1) + px(3, 1) * py(2, 1) + px(2, 1) * py(1, 1) - px(2, 1) * py(3, 1) - px(3, 1) * py(1, 1))
                J1(1, 1) = xi1
                J1(1, 2) = eta1
                ' The third coordinate, belonging to node 3, follows because the three area
                ' coordinates always sum to one; in the example it is 0.25.
                J1(1, 3) = 1.0# - xi1 - eta1
                ' Degrees of freedom are interleaved per node: node k's x goes to column 2k-1 in
                ' row 1 and its y to column 2k in row 2, both weighted by the same shape value.
                Nai1(1, 1) = J1(1, 1)
                Nai1(1, 3) = J1(1, 2)
                Nai1(1, 5) = J1(1, 3)
                Nai1(2, 2) = J1(1, 1)
                Nai1(2, 4) = J1(1, 2)
                Nai1(2, 6) = J1(1, 3)
                ' The same area-coordinate formulas are applied to the second point using the
                ' second host's corners, column 2 of px and py.
                xi2 = (-py(2, 2) * x2 + px(3, 2) * py(2, 2) + py(3, 2) * x2 + px(2, 2) * Y2 - px(2, 2) * py(3, 2) - px(3, 2) * Y2) / (-px(1, 2) * py(2, 2) + px(1, 2) * py(3, 2) + px(3, 2) * py(2, 2) + px(2, 2) * py(1, 2) - px(2, 2) * py(3, 2) - px(3, 2) * py(1, 2))
                eta2 = (py(1, 2) * x2 - px(3, 2) * py(1, 2) - py(3, 2) * x2 - px(1, 2) * Y2 + px(1, 2) * py(3, 2) + px(3, 2) * Y2) / (-px(1, 2) * py(2, 2) + px(1, 2) * py(3, 2) + px(3, 2) * py(2, 2) + px(2, 2) * py(1, 2) - px(2, 2) * py(3, 2) - px(3, 2) * py(1, 2))
                J1(2, 1) = xi2
                J1(2, 2) = eta2
                J1(2, 3) = 1.0# - xi2 - eta2
                ' The second host's columns start after the first host's six, so its node k uses
                ' columns 6+2k-1 and 6+2k.
                Nai1(3, 7) = J1(2, 1)
                Nai1(3, 9) = J1(2, 2)
                Nai1(3, 11) = J1(2, 3)
                Nai1(4, 8) = J1(2, 1)
                Nai1(4, 10) = J1(2, 2)
                Nai1(4, 12) = J1(2, 3)
                ' Jac becomes the 12-by-4 transpose of Nai1, with one row per host degree of
                ' freedom and one column per point component.
                FiniteElementMath.CopyTransposedMatrix(Jac, Nai1, 4, 12)
                ' MultiplyMatrices receives Jac, K and pr with sizes 12, 4 and 1; 12 and 4 are the
                ' shape Jac was given above, so a product of Jac with K has one row per degree of
                ' freedom of the two hosts.
                FiniteElementMath.MultiplyMatrices(Jac, K, pr, 12, 4, 1)

            Case 2
                ' Mode 2 uses six nodes per host, so each element contributes 12 columns and the
                ' two together 24.
                ReDim Nai1(4, 24)
                ReDim Jac(24, 4)
                For i = 1 To 4
                    For j = 1 To 24
                        Nai1(i, j) = 0.0#
                    Next
                Next
                ReDim J1(2, 6)
                ReDim px(3, 2)
                ReDim py(3, 2)
                ' Only nodes 1 to 3 of each host are read for geometry; the natural coordinates
                ' come from the straight-sided triangle through the corners, and mid-side node
                ' positions are never used.
                px(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).XCoordinate
                py(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).YCoordinate
                px(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).XCoordinate
                py(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).YCoordinate
                px(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).XCoordinate
                py(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).YCoordinate
                px(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).XCoordinate
                py(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).YCoordinate
                px(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).XCoordinate
                py(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).YCoordinate
                px(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).XCoordinate
                py(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).YCoordinate
                xi1 = (-py(2, 1) * x1 + px(3, 1) * py(2, 1) + py(3, 1) * x1 + px(2, 1) * Y1 - px(2, 1) * py(3, 1) - px(3, 1) * Y1) / (-px(1, 1) * py(2, 1) + px(1, 1) * py(3, 1) + px(3, 1) * py(2, 1) + px(2, 1) * py(1, 1) - px(2, 1) * py(3, 1) - px(3, 1) * py(1, 1))
                eta1 = (py(1, 1) * x1 - px(3, 1) * py(1, 1) - py(3, 1) * x1 - px(1, 1) * Y1 + px(1, 1) * py(3, 1) + px(3, 1) * Y1) / (-px(1, 1) * py(2, 1) + px(1, 1) * py(3, 1) + px(3, 1) * py(2, 1) + px(2, 1) * py(1, 1) - px(2, 1) * py(3, 1) - px(3, 1) * py(1, 1))
                ' The six quadratic triangle functions take L1 = xi1, L2 = eta1 and L3 = 1 - xi1 -
                ' eta1. Each corner uses L(2L - 1) and each mid-side node uses 4 times the product
                ' of its two corners' coordinates. At the centroid, where every L is 1/3, the
                ' corners give -1/9 and the mid-side nodes 4/9, which sum to one.
                J1(1, 1) = xi1 * (2.0# * xi1 - 1.0#)
                J1(1, 2) = eta1 * (2.0# * eta1 - 1.0#)
                J1(1, 3) = (1.0# - xi1 - eta1) * (2.0# * (1.0# - xi1 - eta1) - 1.0#)
                ' Entries 4, 5 and 6 pair corners 1-2, 2-3 and 3-1 respectively, so the host's
                ' nodes 4 to 6 must follow that edge order.
                J1(1, 4) = 4.0# * xi1 * eta1
                J1(1, 5) = 4.0# * eta1 * (1.0# - xi1 - eta1)
                J1(1, 6) = 4.0# * (1.0# - xi1 - eta1) * xi1
                Nai1(1, 1) = J1(1, 1)
                Nai1(1, 3) = J1(1, 2)
                Nai1(1, 5) = J1(1, 3)
                Nai1(1, 7) = J1(1, 4)
                Nai1(1, 9) = J1(1, 5)
                Nai1(1, 11) = J1(1, 6)
                Nai1(2, 2) = J1(1, 1)
                Nai1(2, 4) = J1(1, 2)
                Nai1(2, 6) = J1(1, 3)
                Nai1(2, 8) = J1(1, 4)
                Nai1(2, 10) = J1(1, 5)
                Nai1(2, 12) = J1(1, 6)
                xi2 = (-py(2, 2) * x2 + px(3, 2) * py(2, 2) + py(3, 2) * x2 + px(2, 2) * Y2 - px(2, 2) * py(3, 2) - px(3, 2) * Y2) / (-px(1, 2) * py(2, 2) + px(1, 2) * py(3, 2) + px(3, 2) * py(2, 2) + px(2, 2) * py(1, 2) - px(2, 2) * py(3, 2) - px(3, 2) * py(1, 2))
                eta2 = (py(1, 2) * x2 - px(3, 2) * py(1, 2) - py(3, 2) * x2 - px(1, 2) * Y2 + px(1, 2) * py(3, 2) + px(3, 2) * Y2) / (-px(1, 2) * py(2, 2) + px(1, 2) * py(3, 2) + px(3, 2) * py(2, 2) + px(2, 2) * py(1, 2) - px(2, 2) * py(3, 2) - px(3, 2) * py(1, 2))
                ' The second point repeats the six-function evaluation with the second host's area
                ' coordinates.
                J1(2, 1) = xi2 * (2.0# * xi2 - 1.0#)
                J1(2, 2) = eta2 * (2.0# * eta2 - 1.0#)
                J1(2, 3) = (1.0# - xi2 - eta2) * (2.0# * (1.0# - xi2 - eta2) - 1.0#)
                J1(2, 4) = 4.0# * xi2 * eta2
                J1(2, 5) = 4.0# * eta2 * (1.0# - xi2 - eta2)
                J1(2, 6) = 4.0# * (1.0# - xi2 - eta2) * xi2
                ' The second host's twelve columns follow the first host's, starting at column 13.
                Nai1(3, 13) = J1(2, 1)
                Nai1(3, 15) = J1(2, 2)
                Nai1(3, 17) = J1(2, 3)
                Nai1(3, 19) = J1(2, 4)
                Nai1(3, 21) = J1(2, 5)
                Nai1(3, 23) = J1(2, 6)
                Nai1(4, 14) = J1(2, 1)
                Nai1(4, 16) = J1(2, 2)
                Nai1(4, 18) = J1(2, 3)
                Nai1(4, 20) = J1(2, 4)
                Nai1(4, 22) = J1(2, 5)
                Nai1(4, 24) = J1(2, 6)
                ' The transpose is 24-by-4 and the sizes passed on are 24, 4 and 1.
                FiniteElementMath.CopyTransposedMatrix(Jac, Nai1, 4, 24)
                FiniteElementMath.MultiplyMatrices(Jac, K, pr, 24, 4, 1)

            Case 3
                ' Mode 3 uses four nodes per host, giving 8 columns each and 16 in total.
                ReDim Nai1(4, 16)
                ReDim Jac(16, 4)
                For i = 1 To 4
                    For j = 1 To 16
                        Nai1(i, j) = 0.0#
                    Next
                Next
                ReDim J1(2, 4)
                ReDim px(4, 2)
                ReDim py(4, 2)
                px(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).XCoordinate
                py(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).YCoordinate
                px(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).XCoordinate
                py(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).YCoordinate
                px(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).XCoordinate
                py(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).YCoordinate
                px(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(4)).XCoordinate
                py(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(4)).YCoordinate
                px(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).XCoordinate
                py(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).YCoordinate
                px(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).XCoordinate
                py(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).YCoordinate
                px(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).XCoordinate
                py(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).YCoordinate
                px(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(4)).XCoordinate
                py(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(4)).YCoordinate
                ' These coefficients write the bilinear map as 4x = ax0 + axXi*xi + axEta*eta +
                ' axXiEta*xi*eta, with node 1 at (-1,-1), node 2 at (1,-1), node 3 at (1,1) and
                ' node 4 at (-1,1).
                ax0 = px(1, 1) + px(2, 1) + px(3, 1) + px(4, 1)
                axEta = -px(1, 1) - px(2, 1) + px(3, 1) + px(4, 1)
                axXi = -px(1, 1) + px(2, 1) + px(3, 1) - px(4, 1)
                axXiEta = px(1, 1) - px(2, 1) + px(3, 1) - px(4, 1)
                ' sumY1 plays for y the role that ax0 plays for x, and the three ay terms follow
                ' the same sign pattern as the ax terms.
                Dim sumY1 As Double = py(1, 1) + py(2, 1) + py(3, 1) + py(4, 1)
                ayEta = -py(1, 1) - py(2, 1) + py(3, 1) + py(4, 1)
                ayXi = -py(1, 1) + py(2, 1) + py(3, 1) - py(4, 1)
                ayXiEta = py(1, 1) - py(2, 1) + py(3, 1) - py(4, 1)
                ' Solving the x equation for xi and substituting it into the y equation leaves
                ' qa*eta^2 + qb*eta + qc = 0. qa carries the xi*eta cross terms, which is why it
                ' vanishes for parallelograms.
                qa = axXiEta * ayEta - ayXiEta * axEta
                qb = sumY1 * axXiEta + axXi * ayEta - axEta * ayXi + 4.0# * x1 * ayXiEta - ax0 * ayXiEta - 4.0# * Y1 * axXiEta
                qc = sumY1 * axXi + 4.0# * ayXi * x1 - ayXi * ax0 - 4.0# * Y1 * axXi
                ' With qa at least 1e-10 in size the quadratic formula is used. If qa is NaN,
                ' neither branch runs and eta1 keeps its default of zero.
                If Abs(qa) >= 1.0E-10 Then
                    ' A negative discriminant makes Sqrt return NaN, so both roots become NaN and
                    ' the later range test sends the NaN root2 onward.
                    root1 = (-qb + Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    root2 = (-qb - Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    Dim rootSel As Integer
                    ' root1 is kept when it lies in the closed interval from -1 to 1; otherwise
                    ' root2 is taken without its own range check. A point outside the host can
                    ' therefore yield an eta outside that interval.
                    If root1 >= -1.0# And root1 <= 1.0# Then
                        rootSel = 0
                    Else
                        rootSel = 1
                    End If
                    If rootSel = 0 Then
                        eta1 = root1
                    Else
                        eta1 = root2
                    End If
                ElseIf Abs(qa) < 1.0E-10 Then
                    ' This branch is reached when qa is zero or nearly zero, for example in a
                    ' parallelogram where the xi*eta terms cancel, so the equation is linear in
                    ' eta. Example: for the square (0,0),(2,0),(2,2),(0,2) and y = 0.5, qb = 16
                    ' and qc = 8, so eta = -0.5. If qb is also zero, the division yields Infinity
                    ' or NaN.
                    eta1 = -qc / qb
                End If
                ' xi follows from the x equation once eta is known. Using the square example from
                ' the linear branch with x = 1.5 gives (6 - 4) / 4 = 0.5. A zero denominator
                ' yields Infinity or NaN.
                xi1 = (4.0# * x1 - (ax0 + eta1 * axEta)) / (axXi + eta1 * axXiEta)
                ' These are the four bilinear shape functions, one per corner in the order listed
                ' above, and they sum to one at any xi and eta.
                J1(1, 1) = 0.25 * (1.0# - xi1) * (1.0# - eta1)
                J1(1, 2) = 0.25 * (1.0# + xi1) * (1.0# - eta1)
                J1(1, 3) = 0.25 * (1.0# + xi1) * (1.0# + eta1)
                J1(1, 4) = 0.25 * (1.0# - xi1) * (1.0# + eta1)
                ' The first host's four nodes fill columns 1 to 8 with the same odd-x, even-y
                ' interleaving as in the triangle cases.
                Nai1(1, 1) = J1(1, 1)
                Nai1(1, 3) = J1(1, 2)
                Nai1(1, 5) = J1(1, 3)
                Nai1(1, 7) = J1(1, 4)
                Nai1(2, 2) = J1(1, 1)
                Nai1(2, 4) = J1(1, 2)
                Nai1(2, 6) = J1(1, 3)
                Nai1(2, 8) = J1(1, 4)
                ' The coefficient variables are overwritten with the second host's corners, so the
                ' first point's shape values must already be stored in J1 and Nai1 at this point.
                ax0 = px(1, 2) + px(2, 2) + px(3, 2) + px(4, 2)
                axEta = -px(1, 2) - px(2, 2) + px(3, 2) + px(4, 2)
                axXi = -px(1, 2) + px(2, 2) + px(3, 2) - px(4, 2)
                axXiEta = px(1, 2) - px(2, 2) + px(3, 2) - px(4, 2)
                Dim sumY2 As Double = py(1, 2) + py(2, 2) + py(3, 2) + py(4, 2)
                ayEta = -py(1, 2) - py(2, 2) + py(3, 2) + py(4, 2)
                ayXi = -py(1, 2) + py(2, 2) + py(3, 2) - py(4, 2)
                ayXiEta = py(1, 2) - py(2, 2) + py(3, 2) - py(4, 2)
                ' The quadratic for the second point is built exactly as for the first, using x2
                ' and Y2.
                qa = axXiEta * ayEta - ayXiEta * axEta
                qb = sumY2 * axXiEta + axXi * ayEta - axEta * ayXi + 4.0# * x2 * ayXiEta - ax0 * ayXiEta - 4.0# * Y2 * axXiEta
                qc = sumY2 * axXi + 4.0# * ayXi * x2 - ayXi * ax0 - 4.0# * Y2 * axXi
                ' The same tolerance, root choice and NaN behaviour apply here. A NaN qa leaves
                ' eta2 at its default of zero.
                If Abs(qa) >= 1.0E-10 Then
                    root1 = (-qb + Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    root2 = (-qb - Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    Dim rootSel As Integer
                    If root1 >= -1.0# And root1 <= 1.0# Then
                        rootSel = 0
                    Else
                        rootSel = 1
                    End If
                    If rootSel = 0 Then
                        eta2 = root1
                    Else
                        eta2 = root2
                    End If
                ElseIf Abs(qa) < 1.0E-10 Then
                    eta2 = -qc / qb
                End If
                ' xi2 is back-substituted from the second host's x equation, exactly as for the
                ' first point.
                xi2 = (4.0# * x2 - (ax0 + eta2 * axEta)) / (axXi + eta2 * axXiEta)
                J1(2, 1) = 0.25 * (1.0# - xi2) * (1.0# - eta2)
                J1(2, 2) = 0.25 * (1.0# + xi2) * (1.0# - eta2)
                J1(2, 3) = 0.25 * (1.0# + xi2) * (1.0# + eta2)
                J1(2, 4) = 0.25 * (1.0# - xi2) * (1.0# + eta2)
                ' The second host's columns begin at 9 and run to 16.
                Nai1(3, 9) = J1(2, 1)
                Nai1(3, 11) = J1(2, 2)
                Nai1(3, 13) = J1(2, 3)
                Nai1(3, 15) = J1(2, 4)
                Nai1(4, 10) = J1(2, 1)
                Nai1(4, 12) = J1(2, 2)
                Nai1(4, 14) = J1(2, 3)
                Nai1(4, 16) = J1(2, 4)
                ' The transpose is 16-by-4 and the sizes passed on are 16, 4 and 1.
                FiniteElementMath.CopyTransposedMatrix(Jac, Nai1, 4, 16)
                FiniteElementMath.MultiplyMatrices(Jac, K, pr, 16, 4, 1)

            Case 4
                ' Mode 4 uses eight nodes per host, giving 16 columns each and 32 in total.
                ReDim Nai1(4, 32)
                ReDim Jac(32, 4)
                For i = 1 To 4
                    For j = 1 To 32
                        Nai1(i, j) = 0.0#
                    Next
                Next
                ' J1 now holds eight values per point: corners 1 to 4 in entries 1 to 4, and
                ' mid-side nodes 5 to 8 in entries 5 to 8.
                ReDim J1(2, 8)
                ReDim px(4, 2)
                ReDim py(4, 2)
                px(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).XCoordinate
                py(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(1)).YCoordinate
                px(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).XCoordinate
                py(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(2)).YCoordinate
                px(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).XCoordinate
                py(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(3)).YCoordinate
                px(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(4)).XCoordinate
                py(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(1)).Nodes(4)).YCoordinate
                px(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).XCoordinate
                py(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(1)).YCoordinate
                px(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).XCoordinate
                py(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(2)).YCoordinate
                px(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).XCoordinate
                py(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(3)).YCoordinate
                px(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(4)).XCoordinate
                py(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(npp).PlaneElement(2)).Nodes(4)).YCoordinate
                ' Natural coordinates come from the bilinear map of corners 1 to 4 only, so
                ' mid-side node positions are never read, as in mode 2.
                ax0 = px(1, 1) + px(2, 1) + px(3, 1) + px(4, 1)
                axEta = -px(1, 1) - px(2, 1) + px(3, 1) + px(4, 1)
                axXi = -px(1, 1) + px(2, 1) + px(3, 1) - px(4, 1)
                axXiEta = px(1, 1) - px(2, 1) + px(3, 1) - px(4, 1)
                Dim sumY1 As Double = py(1, 1) + py(2, 1) + py(3, 1) + py(4, 1)
                ayEta = -py(1, 1) - py(2, 1) + py(3, 1) + py(4, 1)
                ayXi = -py(1, 1) + py(2, 1) + py(3, 1) - py(4, 1)
                ayXiEta = py(1, 1) - py(2, 1) + py(3, 1) - py(4, 1)
                qa = axXiEta * ayEta - ayXiEta * axEta
                qb = sumY1 * axXiEta + axXi * ayEta - axEta * ayXi + 4.0# * x1 * ayXiEta - ax0 * ayXiEta - 4.0# * Y1 * axXiEta
                qc = sumY1 * axXi + 4.0# * ayXi * x1 - ayXi * ax0 - 4.0# * Y1 * axXi
                If Abs(qa) >= 1.0E-10 Then
                    root1 = (-qb + Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    root2 = (-qb - Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    Dim rootSel As Integer
                    If root1 >= -1.0# And root1 <= 1.0# Then
                        rootSel = 0
                    Else
                        rootSel = 1
                    End If
                    If rootSel = 0 Then
                        eta1 = root1
                    Else
                        eta1 = root2
                    End If
                ElseIf Abs(qa) < 1.0E-10 Then
                    eta1 = -qc / qb
                End If
                xi1 = (4.0# * x1 - (ax0 + eta1 * axEta)) / (axXi + eta1 * axXiEta)
                ' Corner functions of the eight-node quadrilateral equal a quarter of the bilinear
                ' factor times a linear term that vanishes at the neighbouring mid-side nodes. At
                ' the centre (xi = eta = 0), each corner gives 0.25 * 1 * (-1) * 1 = -0.25.
                J1(1, 1) = 0.25 * (1.0# - xi1) * (eta1 - 1.0#) * (1.0# + xi1 + eta1)
                J1(1, 2) = 0.25 * (1.0# + xi1) * (eta1 - 1.0#) * (1.0# - xi1 + eta1)
                J1(1, 3) = 0.25 * (1.0# + xi1) * (eta1 + 1.0#) * (-1.0# + xi1 + eta1)
                J1(1, 4) = 0.25 * (xi1 - 1.0#) * (eta1 + 1.0#) * (xi1 - eta1 + 1.0#)
                ' Entries 5 to 8 belong to the mid-side nodes on the edges eta = -1, xi = 1, eta =
                ' 1 and xi = -1 in that order. At the centre each gives 0.5, so the eight values
                ' sum to one.
                J1(1, 5) = 0.5 * (1.0# - eta1) * (1.0# - xi1 ^ 2)
                J1(1, 6) = 0.5 * (1.0# + xi1) * (1.0# - eta1 ^ 2)
                J1(1, 7) = 0.5 * (1.0# + eta1) * (1.0# - xi1 ^ 2)
                J1(1, 8) = 0.5 * (1.0# - xi1) * (1.0# - eta1 ^ 2)
                Nai1(1, 1) = J1(1, 1)
                Nai1(1, 3) = J1(1, 2)
                Nai1(1, 5) = J1(1, 3)
                Nai1(1, 7) = J1(1, 4)
                Nai1(1, 9) = J1(1, 5)
                Nai1(1, 11) = J1(1, 6)
                Nai1(1, 13) = J1(1, 7)
                Nai1(1, 15) = J1(1, 8)
                Nai1(2, 2) = J1(1, 1)
                Nai1(2, 4) = J1(1, 2)
                Nai1(2, 6) = J1(1, 3)
                Nai1(2, 8) = J1(1, 4)
                Nai1(2, 10) = J1(1, 5)
                Nai1(2, 12) = J1(1, 6)
                Nai1(2, 14) = J1(1, 7)
                Nai1(2, 16) = J1(1, 8)
                ' The second host's corner coefficients replace the first host's here, after the
                ' first point's eight values have been stored.
                ax0 = px(1, 2) + px(2, 2) + px(3, 2) + px(4, 2)
                axEta = -px(1, 2) - px(2, 2) + px(3, 2) + px(4, 2)
                axXi = -px(1, 2) + px(2, 2) + px(3, 2) - px(4, 2)
                axXiEta = px(1, 2) - px(2, 2) + px(3, 2) - px(4, 2)
                Dim sumY2 As Double = py(1, 2) + py(2, 2) + py(3, 2) + py(4, 2)
                ayEta = -py(1, 2) - py(2, 2) + py(3, 2) + py(4, 2)
                ayXi = -py(1, 2) + py(2, 2) + py(3, 2) - py(4, 2)
                ayXiEta = py(1, 2) - py(2, 2) + py(3, 2) - py(4, 2)
                qa = axXiEta * ayEta - ayXiEta * axEta
                qb = sumY2 * axXiEta + axXi * ayEta - axEta * ayXi + 4.0# * x2 * ayXiEta - ax0 * ayXiEta - 4.0# * Y2 * axXiEta
                qc = sumY2 * axXi + 4.0# * ayXi * x2 - ayXi * ax0 - 4.0# * Y2 * axXi
                If Abs(qa) >= 1.0E-10 Then
                    root1 = (-qb + Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    root2 = (-qb - Sqrt(qb ^ 2 - 4.0# * qa * qc)) / (2.0# * qa)
                    Dim rootSel As Integer
                    If root1 >= -1.0# And root1 <= 1.0# Then
                        rootSel = 0
                    Else
                        rootSel = 1
                    End If
                    If rootSel = 0 Then
                        eta2 = root1
                    Else
                        eta2 = root2
                    End If
                ElseIf Abs(qa) < 1.0E-10 Then
                    eta2 = -qc / qb
                End If
                ' xi2 is back-substituted from the second host's x equation, exactly as for the
                ' first point.
                xi2 = (4.0# * x2 - (ax0 + eta2 * axEta)) / (axXi + eta2 * axXiEta)
                J1(2, 1) = 0.25 * (1.0# - xi2) * (eta2 - 1.0#) * (1.0# + xi2 + eta2)
                J1(2, 2) = 0.25 * (1.0# + xi2) * (eta2 - 1.0#) * (1.0# - xi2 + eta2)
                J1(2, 3) = 0.25 * (1.0# + xi2) * (eta2 + 1.0#) * (-1.0# + xi2 + eta2)
                J1(2, 4) = 0.25 * (xi2 - 1.0#) * (eta2 + 1.0#) * (xi2 - eta2 + 1.0#)
                J1(2, 5) = 0.5 * (1.0# - eta2) * (1.0# - xi2 ^ 2)
                J1(2, 6) = 0.5 * (1.0# + xi2) * (1.0# - eta2 ^ 2)
                J1(2, 7) = 0.5 * (1.0# + eta2) * (1.0# - xi2 ^ 2)
                J1(2, 8) = 0.5 * (1.0# - xi2) * (1.0# - eta2 ^ 2)
                ' The second host's sixteen columns follow the first host's, running from 17 to
                ' 32.
                Nai1(3, 17) = J1(2, 1)
                Nai1(3, 19) = J1(2, 2)
                Nai1(3, 21) = J1(2, 3)
                Nai1(3, 23) = J1(2, 4)
                Nai1(3, 25) = J1(2, 5)
                Nai1(3, 27) = J1(2, 6)
                Nai1(3, 29) = J1(2, 7)
                Nai1(3, 31) = J1(2, 8)
                Nai1(4, 18) = J1(2, 1)
                Nai1(4, 20) = J1(2, 2)
                Nai1(4, 22) = J1(2, 3)
                Nai1(4, 24) = J1(2, 4)
                Nai1(4, 26) = J1(2, 5)
                Nai1(4, 28) = J1(2, 6)
                Nai1(4, 30) = J1(2, 7)
                Nai1(4, 32) = J1(2, 8)
                ' The transpose is 32-by-4, and the sizes 32, 4 and 1 passed to MultiplyMatrices
                ' match that shape.
                FiniteElementMath.CopyTransposedMatrix(Jac, Nai1, 4, 32)
                FiniteElementMath.MultiplyMatrices(Jac, K, pr, 32, 4, 1)
        End Select
    End Sub


#End Region

End Module
