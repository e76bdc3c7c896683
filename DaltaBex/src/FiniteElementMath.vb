' Computes element-level quantities for a two-dimensional finite element solver: initial and
' geostatic stresses, stiffness matrices, elasticity matrices, body and pressure loads, and
' Gauss-point interpolation. The element types are triangles (SolverState.Mode or elementType 1
' and 2, with three and six nodes) and quadrilaterals (3 and 4, with four and eight nodes). Each
' integrating routine follows the same path. It picks quadrature points, from
' SetTriangleQuadrature for triangles and FiniteElementMath2 otherwise, and evaluates the shape
' functions per point. It then maps them through the Jacobian built from node coordinates and
' accumulates a weighted sum into an array the caller passes in. SolverState, ModelData and
' ConfigState must be filled before any call, because element size, analysis branch and geostatic
' data are read from them.
Option Strict Off
Option Explicit On

''' <summary>
''' The module has only shared Subs and no module-level fields. Results go back through ByRef array
''' arguments indexed from 1, so callers own and size that storage apart from the local work arrays
''' each Sub allocates.
''' </summary>
Module FiniteElementMath

    ''' <summary>
    ''' Clears stress and strain for each element and Gauss point according to AnalysisCode and GeoStaticStress. With
    ''' GeoStaticStress = 2 it also sets geostatic stress in elements whose region in stage ConfigState.StageStart
    ''' matches. Components are 1 = xx, 2 = yy, 3 = xy, 4 = out-of-plane.
    ''' </summary>
    Public Sub InitializeStresses(ByRef stress(,,) As Double, ByRef strain(,,) As Double, ByRef nGauss As Integer, ByRef nElements As Integer)
        Dim nNodes As Short
        Dim shape() As Double
        Dim coords(,) As Double
        Dim ie As Integer
        Dim nDim, igp, inode As Short
        Dim dShape(,) As Double
        ' Sized nGauss + 1 because VB upper bounds are inclusive. Slot 0 stays unused and points
        ' are read from 1 to nGauss.
        Dim gaussCoords(nGauss, 2) As Double
        Dim gaussWeights(nGauss) As Double
        Dim gaussPoint(2) As Double

        'Punti di integrazione in coordinate naturali
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        For ie = 1 To nElements
            For igp = 1 To nGauss
                ' Combinations caught neither here nor in the next block, such as AnalysisCode 4
                ' or 5, leave the arrays exactly as the caller passed them.
                If SolverState.AnalysisCode = 3 Or SolverState.AnalysisCode = 2 Or (SolverState.AnalysisCode = 1 And SolverState.GeoStaticStress = 1) Then
                    stress(1, ie, igp) = 0.0#
                    stress(2, ie, igp) = 0.0#
                    stress(3, ie, igp) = 0.0#
                    stress(4, ie, igp) = 0.0#
                    strain(1, ie, igp) = 0.0#
                    strain(2, ie, igp) = 0.0#
                    strain(3, ie, igp) = 0.0#
                    strain(4, ie, igp) = 0.0#
                End If
                ' AnalysisCode = 6, and AnalysisCode = 1 with GeoStaticStress = 2, are cleared only by this block.
                If SolverState.GeoStaticStress = 2 And (SolverState.AnalysisCode = 3 Or SolverState.AnalysisCode = 2 Or SolverState.AnalysisCode = 1 Or SolverState.AnalysisCode = 6) Then
                    stress(1, ie, igp) = 0.0#
                    stress(2, ie, igp) = 0.0#
                    stress(3, ie, igp) = 0.0#
                    stress(4, ie, igp) = 0.0#
                    strain(1, ie, igp) = 0.0#
                    strain(2, ie, igp) = 0.0#
                    strain(3, ie, igp) = 0.0#
                    strain(4, ie, igp) = 0.0#
                    ' Only elements whose region, looked up in the starting stage, equals resource
                    ' string 19628 receive a geostatic stress. The others keep the zeros just
                    ' written.
                    If ModelData.Stages(ConfigState.StageStart).Region(ModelData.Elements(ie).RegionType) = ResourceStrings.GetString(19628) Then
                        nDim = 2
                        ' Shape arrays are reallocated per Gauss point with the node count of the
                        ' element type. Only the shape values from these calls are needed to place
                        ' the point.
                        Select Case SolverState.Mode
                            Case 1
                                nNodes = 3
                                shape = New Double(3) {}
                                dShape = New Double(2, 3) {}
                                FillLinearShapeFunctions(dShape, shape, gaussCoords, igp)
                                coords = New Double(3, 2) {}
                            Case 2
                                nNodes = 6
                                dShape = New Double(2, 6) {}
                                shape = New Double(6) {}
                                FillQuadraticShapeFunctions(dShape, shape, gaussCoords, igp)
                                coords = New Double(6, 2) {}
                            Case 3
                                nNodes = 4
                                dShape = New Double(2, 4) {}
                                shape = New Double(4) {}
                                FiniteElementMath2.ComputeElementJacobian(dShape, shape, gaussCoords, igp)
                                coords = New Double(4, 2) {}
                            Case 4
                                nNodes = 8
                                dShape = New Double(2, 8) {}
                                shape = New Double(8) {}
                                FillCubicShapeFunctions(dShape, shape, gaussCoords, igp)
                                coords = New Double(8, 2) {}
                        End Select
                        ' Coordinates are copied in the element's own node order, which must match
                        ' the node order the shape functions assume.
                        For inode = 1 To nNodes
                            coords(inode, 1) = ModelData.Nodes(ModelData.Elements(ie).Nodes(inode)).XCoordinate
                            coords(inode, 2) = ModelData.Nodes(ModelData.Elements(ie).Nodes(inode)).YCoordinate
                        Next
                        ' Interpolates the physical Gauss point as the sum of N_i times the node
                        ' coordinates, so gaussPoint(2) is its y. For a linear triangle at the
                        ' one-point centroid, this is the average of the three node positions.
                        MultiplyMatrixVector(shape, coords, nNodes, nDim, gaussPoint)
                        'Tensioni geostatiche iniziali
                        stress(2, ie, igp) = (gaussPoint(2) - SolverState.Threshold) * ModelData.Materials(ModelData.Elements(ie).MaterialType).Density
                        stress(1, ie, igp) = (gaussPoint(2) - SolverState.Threshold) * ModelData.Materials(ModelData.Elements(ie).MaterialType).Density * ModelData.Materials(ModelData.Elements(ie).MaterialType).K0
                        stress(4, ie, igp) = stress(1, ie, igp)
                        stress(3, ie, igp) = 0.0#
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills area-coordinate points and weights for 1, 3 or 7 points. In every case the weights add
    ''' to 1, so integrating routines multiply by 0.5 * detJ to account for the reference triangle's
    ''' area of one half. Any other nPoints matches no case and leaves the arrays untouched; freshly
    ''' allocated arrays then stay zero and add nothing.
    ''' </summary>
    Public Sub SetTriangleQuadrature(ByRef coords(,) As Double, ByRef weights() As Double, ByRef nPoints As Integer)
        Select Case nPoints
            Case 1
                coords(1, 1) = 0.3333333333333333
                coords(1, 2) = 0.3333333333333333
                weights(1) = 1.0#
            Case 3
                ' The three points permute one pair of values between the two coordinate slots,
                ' and they share a weight of one third.
                coords(1, 1) = 0.6666666666666666
                coords(1, 2) = 0.16666666666666666
                coords(2, 1) = 0.16666666666666666
                coords(2, 2) = 0.6666666666666666
                coords(3, 1) = 0.16666666666666666
                coords(3, 2) = 0.16666666666666666
                weights(1) = 0.3333333333333333
                weights(2) = weights(1)
                weights(3) = weights(1)
            Case 7
                ' Points 1 to 3 permute one pair of values, and points 4 to 6 permute another.
                ' Copying the values keeps each group exactly symmetric. Point 7 is the centroid.
                coords(1, 1) = 0.797426985353087
                coords(1, 2) = 0.101286507323456
                coords(2, 1) = coords(1, 2)
                coords(2, 2) = coords(1, 1)
                coords(3, 1) = coords(1, 2)
                coords(3, 2) = coords(1, 2)
                coords(4, 1) = 0.4701420641051
                coords(4, 2) = coords(4, 1)
                coords(5, 1) = 0.0597158717898
                coords(5, 2) = coords(4, 1)
                coords(6, 1) = coords(4, 1)
                coords(6, 2) = coords(5, 1)
                coords(7, 1) = 0.3333333333333333
                coords(7, 2) = 0.3333333333333333
                weights(1) = 0.125939180544827
                weights(2) = weights(1)
                weights(3) = weights(1)
                weights(4) = 0.132394152788506
                weights(5) = weights(4)
                weights(6) = weights(4)
                weights(7) = 0.225
        End Select
    End Sub

    ''' <summary>
    ''' Takes the two stored coordinates of point igp as the first two area coordinates and derives
    ''' the third, so the three shape values always sum to 1. The derivatives with respect to those
    ''' two coordinates are constant, so the Jacobian and B come out the same at every point.
    ''' Example: at (1/3, 1/3) each shape value is 1/3.
    ''' </summary>
    Public Sub FillLinearShapeFunctions(ByRef dShape(,) As Double, ByRef shape() As Double, ByRef gaussCoords(,) As Double, ByRef igp As Integer)
        shape(1) = gaussCoords(igp, 1)
        shape(2) = gaussCoords(igp, 2)
        shape(3) = 1.0# - shape(1) - shape(2)
        dShape(1, 1) = 1.0#
        dShape(1, 2) = 0.0#
        dShape(1, 3) = -1.0#
        dShape(2, 1) = 0.0#
        dShape(2, 2) = 1.0#
        dShape(2, 3) = -1.0#
    End Sub

    ''' <summary>
    ''' Six-node triangle in l1, l2 and l3 = 1 - l1 - l2. Shapes 1 to 3 belong to the corners, and 4
    ''' to 6 to the mid-sides between nodes 1-2, 2-3 and 3-1, so element node lists must follow that
    ''' order. Derivatives are taken with respect to l1 and l2 with l3 eliminated. Example: at l1 =
    ''' 1 only shape 1 equals 1 and all others are 0.
    ''' </summary>
    Public Sub FillQuadraticShapeFunctions(ByRef dShape(,) As Double, ByRef shape() As Double, ByRef gaussCoords(,) As Double, ByRef igp As Short)
        Dim l2 As Double, l3 As Double
        Dim l1 As Double = gaussCoords(igp, 1)
        l2 = gaussCoords(igp, 2)
        l3 = 1.0# - l1 - l2
        shape(1) = (2.0# * l1 - 1.0#) * l1
        shape(2) = (2.0# * l2 - 1.0#) * l2
        shape(3) = (2.0# * l3 - 1.0#) * l3
        shape(4) = 4.0# * l1 * l2
        shape(5) = 4.0# * l2 * l3
        shape(6) = 4.0# * l3 * l1
        dShape(1, 1) = 4.0# * l1 - 1.0#
        dShape(1, 2) = 0.0#
        ' The derivative with respect to l1 of (2 l3 - 1) l3 is (4 l3 - 1) times dl3/dl1 = -1,
        ' hence the sign. The same rule produces each l3 term below.
        dShape(1, 3) = -(4.0# * l3 - 1.0#)
        dShape(1, 4) = 4.0# * l2
        dShape(1, 5) = -4.0# * l2
        dShape(1, 6) = 4.0# * (l3 - l1)
        dShape(2, 1) = 0.0#
        dShape(2, 2) = 4.0# * l2 - 1.0#
        dShape(2, 3) = -(4.0# * l3 - 1.0#)
        dShape(2, 4) = 4.0# * l1
        dShape(2, 5) = 4.0# * (l3 - l2)
        dShape(2, 6) = -4.0# * l1
    End Sub

    ''' <summary>
    ''' Eight-node quadrilateral on csi and eta in [-1, 1]. Shapes 1 to 4 are the corners (-1,-1),
    ''' (1,-1), (1,1) and (-1,1); shapes 5 to 8 are the mid-sides on eta = -1, csi = 1, eta = 1 and
    ''' csi = -1. Every term is built from the four quarter factors, so the multipliers 4 and 32
    ''' restore the usual scaling, e.g. shape(5) = 32 * csiMinus * etaMinus * csiPlus = (1 -
    ''' csi^2)(1 - eta)/2. Row 1 of dShape holds d/dcsi and row 2 holds d/deta.
    ''' </summary>
    Public Sub FillCubicShapeFunctions(ByRef dShape(,) As Double, ByRef shape() As Double, ByRef gaussCoords(,) As Double, ByRef igp As Short)
        Dim eta, etaMinus, etaPlus, csiMinus, csiPlus As Double
        Dim csi As Double = gaussCoords(igp, 1)
        eta = gaussCoords(igp, 2)
        etaMinus = 0.25 * (1.0# - eta)
        etaPlus = 0.25 * (1.0# + eta)
        csiMinus = 0.25 * (1.0# - csi)
        csiPlus = 0.25 * (1.0# + csi)
        shape(1) = 4.0# * csiMinus * etaMinus * (-csi - eta - 1.0#)
        shape(2) = 4.0# * csiPlus * etaMinus * (csi - eta - 1.0#)
        shape(3) = 4.0# * csiPlus * etaPlus * (csi + eta - 1.0#)
        shape(4) = 4.0# * csiMinus * etaPlus * (-csi + eta - 1.0#)
        shape(5) = 32.0# * csiMinus * etaMinus * csiPlus
        shape(6) = 32.0# * csiPlus * etaMinus * etaPlus
        shape(7) = 32.0# * csiMinus * etaPlus * csiPlus
        shape(8) = 32.0# * csiMinus * etaMinus * etaPlus
        dShape(1, 1) = etaMinus * (2.0# * csi + eta)
        dShape(1, 2) = etaMinus * (2.0# * csi - eta)
        dShape(1, 3) = etaPlus * (2.0# * csi + eta)
        dShape(1, 4) = etaPlus * (2.0# * csi - eta)
        dShape(1, 5) = -4.0# * etaMinus * csi
        dShape(1, 6) = 8.0# * etaMinus * etaPlus
        dShape(1, 7) = -4.0# * etaPlus * csi
        dShape(1, 8) = -8.0# * etaMinus * etaPlus
        dShape(2, 1) = csiMinus * (csi + 2.0# * eta)
        dShape(2, 2) = csiPlus * (2.0# * eta - csi)
        dShape(2, 3) = csiPlus * (csi + 2.0# * eta)
        dShape(2, 4) = csiMinus * (2.0# * eta - csi)
        dShape(2, 5) = -8.0# * csiMinus * csiPlus
        dShape(2, 6) = -4.0# * csiPlus * eta
        dShape(2, 7) = 8.0# * csiMinus * csiPlus
        dShape(2, 8) = -4.0# * csiMinus * eta
    End Sub

    ''' <summary>
    ''' Computes result = transpose(matrix) times vector: for each column j it sums matrix(i, j) *
    ''' vector(i) over the rows. Each result(j) is reset before summing, so earlier contents never
    ''' leak in. With shape values and node coordinates this gives a point's physical x and y.
    ''' </summary>
    Public Sub MultiplyMatrixVector(ByRef vector() As Double, ByRef matrix(,) As Double, ByRef nRows As Short, ByRef nCols As Short, ByRef result() As Double)
        Dim i, j As Short
        For j = 1 To nCols
            result(j) = 0.0#
            For i = 1 To nRows
                result(j) = result(j) + matrix(i, j) * vector(i)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Zeros entries 1 to n; entry 0 and anything past n keep their values.
    ''' </summary>
    Public Sub ZeroVector(ByRef vector() As Double, ByRef n As Integer)
        Dim i As Integer
        For i = 1 To n
            vector(i) = 0.0#
        Next
    End Sub

    ''' <summary>
    ''' Builds the element stiffness ke as the sum over Gauss points of transpose(B) * D * B times
    ''' each point's integration factor. stressState selects D: 1 for plane stress and 2 for plane
    ''' strain, both with 3 components, and 3 for four components. elementType selects the shape
    ''' functions, and B is built from the Jacobian-mapped derivatives. ke is zeroed first and must
    ''' be at least nDof by nDof, with degrees of freedom ordered x, y per node.
    ''' </summary>
    Public Sub BuildElementMatrices(ByRef elementType As Integer, ByRef nGauss As Short, ByRef elementIndex As Integer, ByRef stressState As Short, ByRef coords(,) As Double, ByRef young As Single, ByRef poisson As Single, ByRef thickness As Single, ByRef ke(,) As Double)
        Dim detJ As Double
        Dim nStress, nDof, nNodes As Short
        Dim dShapeLocal(,) As Double, dShapeGlobal(,) As Double, elasticity(,) As Double
        Dim shape() As Double
        Dim radius As Double
        Dim gaussWeights() As Double
        Dim bMatrix(,) As Double, bTransposed(,) As Double, db(,) As Double, kGauss(,) As Double
        Dim factor As Double
        Dim jacobian(2, 2) As Double
        Dim invJacobian(2, 2) As Double
        Dim igp, nDim As Short
        Dim gaussCoords(,) As Double

        Select Case elementType
            Case 1
                dShapeLocal = New Double(2, 3) {}
                dShapeGlobal = New Double(2, 3) {}
                shape = New Double(3) {}
                nNodes = 3
                ' nDof is always twice nNodes, because each node carries an x and a y
                ' displacement.
                nDof = 6
            Case 2
                dShapeLocal = New Double(2, 6) {}
                dShapeGlobal = New Double(2, 6) {}
                shape = New Double(6) {}
                nNodes = 6
                nDof = 12
            Case 3
                dShapeLocal = New Double(2, 4) {}
                dShapeGlobal = New Double(2, 4) {}
                shape = New Double(4) {}
                nNodes = 4
                nDof = 8
            Case 4
                dShapeLocal = New Double(2, 8) {}
                dShapeGlobal = New Double(2, 8) {}
                shape = New Double(8) {}
                nNodes = 8
                nDof = 16
        End Select
        nDim = 2

        'Matrice elastica
        Select Case stressState
            Case 1
                nStress = 3
                elasticity = New Double(nStress, nStress) {}
                FillPlaneStressMatrix(elasticity, young, poisson)
            Case 2
                nStress = 3
                elasticity = New Double(nStress, nStress) {}
                FillPlaneStrainMatrix(elasticity, young, poisson)
            Case 3
                nStress = 4
                elasticity = New Double(nStress, nStress) {}
                FillSolidElasticityMatrix(elasticity, young, poisson)
        End Select

        ' These sizes depend on nStress and nDof, so both Select Case blocks above must run before
        ' this point.
        gaussCoords = New Double(nGauss, 2) {}
        gaussWeights = New Double(nGauss) {}
        bMatrix = New Double(nStress, nDof) {}
        bTransposed = New Double(nDof, nStress) {}
        db = New Double(nStress, nDof) {}
        kGauss = New Double(nDof, nDof) {}
        ZeroMatrixBlock(ke, nDof, nDof)

        If elementType = 1 Or elementType = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        For igp = 1 To nGauss
            Select Case elementType
                Case 1
                    FillLinearShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
                Case 2
                    FillQuadraticShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(dShapeLocal, shape, gaussCoords, igp)
                Case 4
                    FillCubicShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
            End Select
            ' J(i, j) sums dN/dnatural_i times coordinate j, with coords holding one (x, y) row
            ' per node. Example: a linear triangle with nodes (2,0), (0,2) and (0,0) gives J =
            ' [[2,0],[0,2]] and detJ = 4.
            MultiplyMatrices(dShapeLocal, coords, jacobian, nDim, nNodes, nDim)
            InvertTwoByTwo(jacobian, invJacobian, detJ)
            ' Global derivatives are inverse(J) times the natural derivatives, giving dN/dx in row
            ' 1 and dN/dy in row 2.
            MultiplyMatrices(invJacobian, dShapeLocal, dShapeGlobal, nDim, nDim, nNodes)
            ' B is cleared at every point because the filling routines write only the non-zero
            ' pattern. Without the clear, entries such as row 1 in y columns could keep stale
            ' values.
            ZeroMatrixBlock(bMatrix, nStress, nDof)
            Select Case stressState
                Case 1
                    TransposeMatrix(bMatrix, dShapeGlobal, nNodes)
                    ' Plane stress and plane strain use radius 1, so the factor stays detJ *
                    ' weight * thickness.
                    radius = 1.0#
                Case 2
                    TransposeMatrix(bMatrix, dShapeGlobal, nNodes)
                    radius = 1.0#
                Case 3
                    ' With AnalysisCode = 1, row 4 gets N/r and the integrand gets the Gauss-point radius.
                    ' Otherwise row 4 stays zero and radius is 1.
                    If SolverState.AnalysisCode = 1 Then
                        AccumulateWeightedDot(bMatrix, dShapeGlobal, shape, coords, radius, nNodes)
                    Else
                        TransposeMatrix(bMatrix, dShapeGlobal, nNodes)
                        radius = 1.0#
                    End If
            End Select
            'K = Bt * D * B
            MultiplyMatrices(elasticity, bMatrix, db, nStress, nStress, nDof)
            ' B is transposed into its own array so that MultiplyMatrices can form transpose(B) *
            ' (D * B) as a plain product.
            CopyTransposedMatrix(bTransposed, bMatrix, nStress, nDof)
            MultiplyMatrices(bTransposed, db, kGauss, nDof, nStress, nDof)
            ' Triangle weights sum to 1 over a reference area of one half, hence the 0.5. In the
            ' example above, one point with weight 1 and thickness 1 gives factor 0.5 * 4 = 2,
            ' which is the triangle's area.
            If elementType = 1 Or elementType = 2 Then
                factor = 0.5 * detJ * gaussWeights(igp) * radius * thickness
            Else
                factor = detJ * gaussWeights(igp) * radius * thickness
            End If
            ' kGauss is fully overwritten by the product each pass, so it needs no clearing, while
            ' ke keeps the running sum.
            ScaleMatrix(kGauss, factor, nDof, nDof)
            AddMatrices(ke, kGauss, nDof, nDof)
        Next
    End Sub

    ''' <summary>
    ''' Fills the 3 by 3 matrix for xx, yy and xy, with the arithmetic done in Double after
    ''' promotion from Single. Example: young = 1000 and poisson = 0.25 give factor = 1000 / 0.9375
    ''' ≈ 1066.7, d(1,2) ≈ 266.7 and d(3,3) = 400.
    ''' </summary>
    Public Sub FillPlaneStressMatrix(ByRef d(,) As Double, ByRef young As Single, ByRef poisson As Single)
        Dim factor As Double
        factor = young / (1 - poisson ^ 2)
        d(1, 1) = factor
        d(2, 2) = factor
        d(3, 3) = 0.5 * factor * (1 - poisson)
        d(1, 2) = poisson * factor
        d(2, 1) = poisson * factor
        d(1, 3) = 0.0#
        d(3, 1) = 0.0#
        d(3, 2) = 0.0#
        d(2, 3) = 0.0#
    End Sub

    ''' <summary>
    ''' Fills the 3 by 3 matrix for xx, yy and xy. Example: young = 1000 and poisson = 0.25 give
    ''' factor = 1000 / (1.25 * 0.5) = 1600, d(1,1) = 1200, d(1,2) = 400 and d(3,3) = 400.
    ''' </summary>
    Public Sub FillPlaneStrainMatrix(ByRef d(,) As Double, ByRef young As Single, ByRef poisson As Single)
        Dim factor As Double
        Dim oneMinusNu As Double = 1 - poisson
        factor = young / ((1 + poisson) * (1 - 2 * poisson))
        d(1, 1) = oneMinusNu * factor
        d(2, 2) = oneMinusNu * factor
        d(3, 3) = 0.5 * factor * (1 - 2 * poisson)
        d(1, 2) = poisson * factor
        d(2, 1) = poisson * factor
        d(1, 3) = 0.0#
        d(3, 1) = 0.0#
        d(2, 3) = 0.0#
        d(3, 2) = 0.0#
    End Sub

    ''' <summary>
    ''' Extends the plane strain matrix with a fourth, out-of-plane normal component. It couples to
    ''' xx and yy through poisson * factor and has no shear coupling. When (1 + poisson)(1 - 2
    ''' poisson) is zero, that is for poisson 0.5 or -1, it returns without writing; in
    ''' BuildElementMatrices d is newly allocated, so it then stays all zero. Example with young =
    ''' 1000 and poisson = 0.25: d(4,4) = 1200 and d(1,4) = d(2,4) = 400.
    ''' </summary>
    Public Sub FillSolidElasticityMatrix(ByRef d(,) As Double, ByRef young As Single, ByRef poisson As Single)
        Dim factor As Double
        Dim oneMinusNu As Double = 1 - poisson
        If (1 + poisson) * (1 - 2 * poisson) = 0 Then Exit Sub
        factor = young / ((1 + poisson) * (1 - 2 * poisson))
        d(1, 1) = oneMinusNu * factor
        d(2, 2) = oneMinusNu * factor
        d(3, 3) = 0.5 * factor * (1 - 2 * poisson)
        d(4, 4) = oneMinusNu * factor
        d(1, 2) = poisson * factor
        d(2, 1) = poisson * factor
        d(1, 3) = 0.0#
        d(3, 1) = 0.0#
        d(1, 4) = poisson * factor
        d(4, 1) = poisson * factor
        d(2, 3) = 0.0#
        d(3, 2) = 0.0#
        d(2, 4) = poisson * factor
        d(4, 2) = poisson * factor
        d(4, 3) = 0.0#
        d(3, 4) = 0.0#
    End Sub

    ''' <summary>
    ''' Zeros the nRows by nCols block starting at index 1. The counters are Short, which limits the
    ''' block to 32767 in each direction.
    ''' </summary>
    Public Sub ZeroMatrixBlock(ByRef matrix(,) As Double, ByRef nRows As Integer, ByRef nCols As Integer)
        Dim i, j As Short
        For i = 1 To nRows
            For j = 1 To nCols
                matrix(i, j) = 0.0#
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets result = left (nRows by nInner) times right (nInner by nCols) with 1-based indices. The
    ''' partial sum is stored after each k, so the last store holds the full dot product. result
    ''' must be a different array from left and right, because its entries are overwritten while the
    ''' inputs are still being read.
    ''' </summary>
    Public Sub MultiplyMatrices(ByRef left(,) As Double, ByRef right(,) As Double, ByRef result(,) As Double, ByRef nRows As Integer, ByRef nInner As Integer, ByRef nCols As Integer)
        Dim col, row, k As Short
        Dim sum As Double
        For row = 1 To nRows
            For col = 1 To nCols
                sum = 0.0#
                For k = 1 To nInner
                    sum += left(row, k) * right(k, col)
                    result(row, col) = sum
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the determinant in det and writes the inverse as the adjugate divided by det.
    ''' Example: [[2,0],[0,2]] gives det = 4 and inverse [[0.5,0],[0,0.5]]. A zero det yields
    ''' infinite or NaN entries, since Double division does not throw. inverse must be a different
    ''' array from matrix.
    ''' </summary>
    Public Sub InvertTwoByTwo(ByRef matrix(,) As Double, ByRef inverse(,) As Double, ByRef det As Double)
        Dim i, j As Short
        det = matrix(1, 1) * matrix(2, 2) - matrix(1, 2) * matrix(2, 1)
        inverse(1, 1) = matrix(2, 2)
        inverse(1, 2) = -matrix(1, 2)
        inverse(2, 1) = -matrix(2, 1)
        inverse(2, 2) = matrix(1, 1)
        For i = 1 To 2
            For j = 1 To 2
                inverse(i, j) = inverse(i, j) / det
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills the strain-displacement rows from global derivatives. Node k owns columns 2k - 1 (x)
    ''' and 2k (y): row 1 gets dN/dx at x, row 2 gets dN/dy at y, and row 3 gets both as shear. Only
    ''' these entries are written, so the caller zeros B first, and any row 4 is left as it was.
    ''' </summary>
    Public Sub TransposeMatrix(ByRef bMatrix(,) As Double, ByRef dShape(,) As Double, ByRef nNodes As Integer)
        Dim inode, colY, colX As Short
        Dim dX, dY As Double
        For inode = 1 To nNodes
            colY = 2 * inode
            colX = colY - 1
            dX = dShape(1, inode)
            bMatrix(1, colX) = dX
            bMatrix(3, colY) = dX
            dY = dShape(2, inode)
            bMatrix(2, colY) = dY
            bMatrix(3, colX) = dY
        Next
    End Sub

    ''' <summary>
    ''' Writes the same rows 1 to 3 as TransposeMatrix, then row 4 = N_k / radius in each x column.
    ''' radius is returned ByRef as the sum of N_i times node x. Example: a linear triangle with
    ''' node x values 1, 2 and 3 at the one-point centroid gives radius 2 and row 4 entries of 1/6.
    ''' </summary>
    Public Sub AccumulateWeightedDot(ByRef bMatrix(,) As Double, ByRef dShape(,) As Double, ByRef shape() As Double, ByRef coords(,) As Double, ByRef radius As Double, ByRef nNodes As Integer)
        Dim i, inode, colY, colX As Short
        Dim dX, dY As Double
        'Raggio del punto di Gauss
        radius = 0.0#
        For i = 1 To nNodes
            radius = radius + shape(i) * coords(i, 1)
        Next
        For inode = 1 To nNodes
            colY = 2 * inode
            colX = colY - 1
            dX = dShape(1, inode)
            bMatrix(1, colX) = dX
            bMatrix(3, colY) = dX
            dY = dShape(2, inode)
            bMatrix(2, colY) = dY
            bMatrix(3, colX) = dY
            bMatrix(4, colX) = shape(inode) / radius
        Next
    End Sub

    ''' <summary>
    ''' Writes target(j, i) = source(i, j) for an nRows by nCols source, so target must be at least
    ''' nCols by nRows.
    ''' </summary>
    Public Sub CopyTransposedMatrix(ByRef target(,) As Double, ByRef source(,) As Double, ByRef nRows As Integer, ByRef nCols As Integer)
        Dim i, j As Short
        For i = 1 To nRows
            For j = 1 To nCols
                target(j, i) = source(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Multiplies every entry of the 1-based nRows by nCols block in place.
    ''' </summary>
    Public Sub ScaleMatrix(ByRef matrix(,) As Double, ByRef factor As Double, ByRef nRows As Integer, ByRef nCols As Integer)
        Dim i, j As Short
        For i = 1 To nRows
            For j = 1 To nCols
                matrix(i, j) = matrix(i, j) * factor
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds source into target entrywise over the 1-based block, which is how element matrices
    ''' accumulate across Gauss points.
    ''' </summary>
    Public Sub AddMatrices(ByRef target(,) As Double, ByRef source(,) As Double, ByRef nRows As Integer, ByRef nCols As Integer)
        Dim i, j As Short
        For i = 1 To nRows
            For j = 1 To nCols
                target(i, j) = target(i, j) + source(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds an element load vector of length nDof from the integral of each shape function over
    ''' the element. No density or thickness is applied here. When the seismic stage's Action equals
    ''' resource string 19741, the vertical terms are scaled by (1 -
    ''' PseudoVerticalAccelerationFactor). In that case the horizontal terms also get
    ''' -PseudoHorizontalAccelerationFactor times the same integral. The element type comes from
    ''' SolverState.Mode, so coords must hold that many node rows.
    ''' </summary>
    Public Sub AddBodyForceContributions(ByRef nGauss As Integer, ByRef coords(,) As Double, ByRef forces() As Double, ByRef stageIndex As Integer)
        Dim nDim, nNodes As Short
        Dim invJacobian(,) As Double
        Dim detJ As Double
        Dim dShape(,) As Double
        Dim shape() As Double
        Dim nDof As Short
        Dim gaussCoords(,) As Double
        Dim gaussWeights() As Double
        Dim nodeIndex, igp, idof As Short
        Dim jacobian(2, 2) As Double
        Dim factor As Double

        invJacobian = New Double(2, 2) {}
        gaussCoords = New Double(nGauss, 2) {}
        gaussWeights = New Double(nGauss) {}
        nDim = 2
        Select Case SolverState.Mode
            Case 1
                dShape = New Double(2, 3) {}
                shape = New Double(3) {}
                nNodes = 3
                nDof = 6
            Case 2
                dShape = New Double(2, 6) {}
                shape = New Double(6) {}
                nNodes = 6
                nDof = 12
            Case 3
                dShape = New Double(2, 4) {}
                shape = New Double(4) {}
                nNodes = 4
                nDof = 8
            Case 4
                dShape = New Double(2, 8) {}
                shape = New Double(8) {}
                nNodes = 8
                nDof = 16
        End Select

        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        ' igp serves here only as a counter over degrees of freedom; forces is cleared because the
        ' loop below accumulates into it.
        For igp = 1 To nDof
            forces(igp) = 0.0#
        Next

        For igp = 1 To nGauss
            Select Case SolverState.Mode
                Case 1
                    FillLinearShapeFunctions(dShape, shape, gaussCoords, igp)
                Case 2
                    FillQuadraticShapeFunctions(dShape, shape, gaussCoords, igp)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(dShape, shape, gaussCoords, igp)
                Case 4
                    FillCubicShapeFunctions(dShape, shape, gaussCoords, igp)
            End Select
            ' Only detJ from the Jacobian enters the load, since the integrand uses shape values
            ' alone.
            MultiplyMatrices(dShape, coords, jacobian, nDim, nNodes, nDim)
            InvertTwoByTwo(jacobian, invJacobian, detJ)
            If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
                factor = 0.5 * detJ * gaussWeights(igp)
            Else
                factor = detJ * gaussWeights(igp)
            End If
            'Forze verticali
            For idof = 2 To nDof Step 2
                If ModelData.SeismicStages(stageIndex).Action = ResourceStrings.GetString(19741) Then
                    ' idof is even here, so idof / 2 is an exact node number; for example, idof 4
                    ' maps to node 2. Example: a linear triangle of area 2 with one point adds 1/3
                    ' * 2 ≈ 0.667 to each vertical entry, and these sum to the area.
                    forces(idof) = forces(idof) + shape(CInt(idof / 2)) * factor * (1 - ConfigState.PseudoVerticalAccelerationFactor)
                Else
                    forces(idof) = forces(idof) + shape(CInt(idof / 2)) * factor
                End If
            Next
            'Forze orizzontali
            If ModelData.SeismicStages(stageIndex).Action = ResourceStrings.GetString(19741) Then
                For idof = 1 To nDof Step 2
                    ' For odd idof, idof / 2 + 0.5 equals (idof + 1) / 2 exactly, so idof 3 maps
                    ' to node 2 with no rounding involved.
                    nodeIndex = CShort(idof / 2 + 0.5)
                    forces(idof) = forces(idof) + shape(nodeIndex) * factor * -ConfigState.PseudoHorizontalAccelerationFactor
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns a nodal scalar into equivalent nodal forces. At each Gauss point it interpolates the
    ''' value and places it in the xx, yy and out-of-plane slots of a 1 by 4 stress row, with shear
    ''' 0. It multiplies that row by B and integrates with the same factor as the stiffness. Row 4
    ''' of B is never filled here, so each node receives the integral of p times (dN/dx, dN/dy).
    ''' result is cleared before the final add, so it ends equal to this element's vector.
    ''' </summary>
    Public Sub AssembleGlobalSystem(ByRef nGauss As Short, ByRef coords(,) As Double, ByRef nodalValues() As Double, ByRef result() As Double)
        Dim k, nNodes As Short
        Dim detJ As Double
        Dim dShapeLocal(,) As Double, dShapeGlobal(,) As Double
        Dim shape() As Double
        Dim nDof, radius As Short
        Dim gaussForces(,) As Double
        Dim elementForces() As Double
        Dim stressVector(,) As Double
        Dim i, j, nDim, nStress As Short
        Dim jacobian(2, 2) As Double
        Dim invJacobian(2, 2) As Double
        Dim factor As Double
        Dim gaussCoords(nGauss, 2) As Double
        Dim gaussWeights(nGauss) As Double
        Dim bMatrix(,) As Double

        nDim = 2
        nStress = 4
        Select Case SolverState.Mode
            Case 1
                dShapeLocal = New Double(2, 3) {}
                dShapeGlobal = New Double(2, 3) {}
                shape = New Double(3) {}
                nNodes = 3
                nDof = 6
            Case 2
                dShapeLocal = New Double(2, 6) {}
                dShapeGlobal = New Double(2, 6) {}
                shape = New Double(6) {}
                nNodes = 6
                nDof = 12
            Case 3
                dShapeLocal = New Double(2, 4) {}
                dShapeGlobal = New Double(2, 4) {}
                shape = New Double(4) {}
                nNodes = 4
                nDof = 8
            Case 4
                dShapeLocal = New Double(2, 8) {}
                dShapeGlobal = New Double(2, 8) {}
                shape = New Double(8) {}
                nNodes = 8
                nDof = 16
        End Select
        bMatrix = New Double(nStress, nDof) {}
        stressVector = New Double(1, nStress) {}
        gaussForces = New Double(1, nDof) {}
        elementForces = New Double(nDof) {}

        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        For i = 1 To nDof
            result(i) = 0.0#
            gaussForces(1, i) = 0.0#
            elementForces(i) = 0.0#
        Next

        ' stressVector is cleared at each point because the interpolation below accumulates into
        ' it.
        For i = 1 To nGauss
            For j = 1 To nStress
                stressVector(1, j) = 0.0#
            Next
            Select Case SolverState.Mode
                Case 1
                    FillLinearShapeFunctions(dShapeLocal, shape, gaussCoords, i)
                Case 2
                    FillQuadraticShapeFunctions(dShapeLocal, shape, gaussCoords, i)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(dShapeLocal, shape, gaussCoords, i)
                Case 4
                    FillCubicShapeFunctions(dShapeLocal, shape, gaussCoords, i)
            End Select
            MultiplyMatrices(dShapeLocal, coords, jacobian, nDim, nNodes, nDim)
            InvertTwoByTwo(jacobian, invJacobian, detJ)
            MultiplyMatrices(invJacobian, dShapeLocal, dShapeGlobal, nDim, nDim, nNodes)
            ZeroMatrixBlock(bMatrix, nStress, nDof)
            TransposeMatrix(bMatrix, dShapeGlobal, nNodes)
            ' radius is a Short fixed at 1, so the integrand is never weighted by radius.
            radius = 1
            'Pressione nel punto di Gauss
            For k = 1 To nNodes
                ' Example: on a linear triangle, nodal values all 10 give stressVector = (10, 10,
                ' 0, 10), since its shape values sum to 1 at any point.
                stressVector(1, 1) = stressVector(1, 1) + shape(k) * nodalValues(k)
                stressVector(1, 2) = stressVector(1, 2) + shape(k) * nodalValues(k)
                stressVector(1, 4) = stressVector(1, 4) + shape(k) * nodalValues(k)
            Next
            ' A 1 by 4 row times the 4 by nDof B gives one row of nodal forces for this point.
            MultiplyMatrices(stressVector, bMatrix, gaussForces, 1, nStress, nDof)
            If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
                factor = 0.5 * detJ * gaussWeights(i) * radius
            Else
                factor = detJ * gaussWeights(i) * radius
            End If
            For k = 1 To nDof
                elementForces(k) = elementForces(k) + gaussForces(1, k) * factor
            Next
        Next

        For k = 1 To nDof
            result(k) = result(k) + elementForces(k)
        Next
    End Sub

    ''' <summary>
    ''' Interpolates the nodal values to each Gauss point and adds the value into result(row, igp)
    ''' without clearing it first. The caller must therefore zero that row or expect accumulation.
    ''' nodalValues must follow element node order. Example: a linear triangle at the one-point
    ''' centroid with nodal values 3, 6 and 9 adds 6.
    ''' </summary>
    Public Sub AccumulateElementLoad(ByRef nGauss As Short, ByRef nodalValues() As Double, ByRef result(,) As Double, ByRef row As Integer)
        Dim nNodes As Short
        Dim dShape(,) As Double
        Dim shape() As Double, gaussWeights() As Double
        Dim igp, inode As Short
        Dim gaussCoords(nGauss, 2) As Double

        gaussWeights = New Double(nGauss) {}
        Select Case SolverState.Mode
            Case 1
                dShape = New Double(2, 3) {}
                shape = New Double(3) {}
                nNodes = 3
            Case 2
                dShape = New Double(2, 6) {}
                shape = New Double(6) {}
                nNodes = 6
            Case 3
                dShape = New Double(2, 4) {}
                shape = New Double(4) {}
                nNodes = 4
            Case 4
                dShape = New Double(2, 8) {}
                shape = New Double(8) {}
                nNodes = 8
        End Select

        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        For igp = 1 To nGauss
            Select Case SolverState.Mode
                Case 1
                    FillLinearShapeFunctions(dShape, shape, gaussCoords, igp)
                Case 2
                    FillQuadraticShapeFunctions(dShape, shape, gaussCoords, igp)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(dShape, shape, gaussCoords, igp)
                Case 4
                    FillCubicShapeFunctions(dShape, shape, gaussCoords, igp)
            End Select
            For inode = 1 To nNodes
                result(row, igp) = result(row, igp) + shape(inode) * nodalValues(inode)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds the highest node y over elements 1 to SolverState.ElementCount whose region in the given stage
    ''' matches. yMax starts at 0, so the result is 0 when no element matches or all y are negative.
    ''' The value passes through Single, so maxHeight has single precision.
    ''' </summary>
    Public Sub FindMaxRegionHeight(ByRef maxHeight As Double, ByRef stage As Short)
        Dim ie As Integer
        Dim yMax As Single = 0
        Dim y7, y5, y3, y1, y2, y4, y6, y8 As Double
        ' Loops over SolverState.ElementCount rather than a parameter, so that count must be
        ' current before the call.
        For ie = 1 To SolverState.ElementCount
            If ModelData.Stages(stage).Region(ModelData.Elements(ie).RegionType) = ResourceStrings.GetString(19765) Then
                ' Each case reads exactly as many node y values as its element type has nodes; any
                ' other Mode skips the element.
                Select Case SolverState.Mode
                    Case 1
                        y1 = ModelData.Nodes(ModelData.Elements(ie).Nodes(1)).YCoordinate
                        If y1 > yMax Then yMax = CSng(y1)
                        y2 = ModelData.Nodes(ModelData.Elements(ie).Nodes(2)).YCoordinate
                        If y2 > yMax Then yMax = CSng(y2)
                        y3 = ModelData.Nodes(ModelData.Elements(ie).Nodes(3)).YCoordinate
                        If y3 > yMax Then yMax = CSng(y3)
                    Case 2
                        y1 = ModelData.Nodes(ModelData.Elements(ie).Nodes(1)).YCoordinate
                        If y1 > yMax Then yMax = CSng(y1)
                        y2 = ModelData.Nodes(ModelData.Elements(ie).Nodes(2)).YCoordinate
                        If y2 > yMax Then yMax = CSng(y2)
                        y3 = ModelData.Nodes(ModelData.Elements(ie).Nodes(3)).YCoordinate
                        If y3 > yMax Then yMax = CSng(y3)
                        y4 = ModelData.Nodes(ModelData.Elements(ie).Nodes(4)).YCoordinate
                        If y4 > yMax Then yMax = CSng(y4)
                        y5 = ModelData.Nodes(ModelData.Elements(ie).Nodes(5)).YCoordinate
                        If y5 > yMax Then yMax = CSng(y5)
                        y6 = ModelData.Nodes(ModelData.Elements(ie).Nodes(6)).YCoordinate
                        If y6 > yMax Then yMax = CSng(y6)
                    Case 3
                        y1 = ModelData.Nodes(ModelData.Elements(ie).Nodes(1)).YCoordinate
                        If y1 > yMax Then yMax = CSng(y1)
                        y2 = ModelData.Nodes(ModelData.Elements(ie).Nodes(2)).YCoordinate
                        If y2 > yMax Then yMax = CSng(y2)
                        y3 = ModelData.Nodes(ModelData.Elements(ie).Nodes(3)).YCoordinate
                        If y3 > yMax Then yMax = CSng(y3)
                        y4 = ModelData.Nodes(ModelData.Elements(ie).Nodes(4)).YCoordinate
                        If y4 > yMax Then yMax = CSng(y4)
                    Case 4
                        y1 = ModelData.Nodes(ModelData.Elements(ie).Nodes(1)).YCoordinate
                        If y1 > yMax Then yMax = CSng(y1)
                        y2 = ModelData.Nodes(ModelData.Elements(ie).Nodes(2)).YCoordinate
                        If y2 > yMax Then yMax = CSng(y2)
                        y3 = ModelData.Nodes(ModelData.Elements(ie).Nodes(3)).YCoordinate
                        If y3 > yMax Then yMax = CSng(y3)
                        y4 = ModelData.Nodes(ModelData.Elements(ie).Nodes(4)).YCoordinate
                        If y4 > yMax Then yMax = CSng(y4)
                        y5 = ModelData.Nodes(ModelData.Elements(ie).Nodes(5)).YCoordinate
                        If y5 > yMax Then yMax = CSng(y5)
                        y6 = ModelData.Nodes(ModelData.Elements(ie).Nodes(6)).YCoordinate
                        If y6 > yMax Then yMax = CSng(y6)
                        y7 = ModelData.Nodes(ModelData.Elements(ie).Nodes(7)).YCoordinate
                        If y7 > yMax Then yMax = CSng(y7)
                        y8 = ModelData.Nodes(ModelData.Elements(ie).Nodes(8)).YCoordinate
                        If y8 > yMax Then yMax = CSng(y8)
                End Select
            End If
        Next
        maxHeight = yMax
    End Sub

    ''' <summary>
    ''' Copies entries 1 to n; target must have at least n + 1 slots.
    ''' </summary>
    Public Sub CopyVectorRange(ByRef source() As Double, ByRef target() As Double, ByRef n As Integer)
        Dim i As Integer
        For i = 1 To n
            target(i) = source(i)
        Next
    End Sub

    ''' <summary>
    ''' Adds entrywise from index 1 but stops at the first NaN in second, leaving sum unchanged from
    ''' that index on. A NaN in first is not checked and propagates into sum. Example: second = (1,
    ''' NaN, 3) writes only sum(1).
    ''' </summary>
    Public Sub AddVectorsChecked(ByRef first() As Double, ByRef second() As Double, ByRef sum() As Double, ByRef n As Integer)
        Dim i As Integer
        For i = 1 To n
            If Double.IsNaN(second(i)) Then Exit For
            sum(i) = first(i) + second(i)
        Next
    End Sub

    ''' <summary>
    ''' Same stress setup as InitializeStresses, with a fourth index for stages 1 to
    ''' UBound(ModelData.Stages). Stage index 0 is not touched.
    ''' </summary>
    Public Sub InitializeStageStresses(ByRef stress(,,,) As Double, ByRef strain(,,,) As Double, ByRef nGauss As Short, ByRef nElements As Integer)
        Dim nNodes As Short
        Dim shape() As Double
        Dim coords(,) As Double
        Dim ie As Integer
        Dim nDim, igp, inode As Short
        Dim dShape(,) As Double
        ' Sized nGauss + 1; slot 0 stays unused.
        Dim gaussCoords(nGauss, 2) As Double
        Dim gaussWeights(nGauss) As Double
        Dim gaussPoint(2) As Double
        Dim istage As Short

        'Punti di integrazione in coordinate naturali
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        ' Every stage receives the same values, because the region test uses
        ' ConfigState.StageStart and the geostatic stress depends only on the Gauss point, never
        ' on istage.
        For istage = 1 To UBound(ModelData.Stages, 1)
            For ie = 1 To nElements
                For igp = 1 To nGauss
                    If SolverState.AnalysisCode = 3 Or SolverState.AnalysisCode = 2 Or (SolverState.AnalysisCode = 1 And SolverState.GeoStaticStress = 1) Then
                        stress(1, ie, igp, istage) = 0.0#
                        stress(2, ie, igp, istage) = 0.0#
                        stress(3, ie, igp, istage) = 0.0#
                        stress(4, ie, igp, istage) = 0.0#
                        strain(1, ie, igp, istage) = 0.0#
                        strain(2, ie, igp, istage) = 0.0#
                        strain(3, ie, igp, istage) = 0.0#
                        strain(4, ie, igp, istage) = 0.0#
                    End If
                    If SolverState.GeoStaticStress = 2 And (SolverState.AnalysisCode = 3 Or SolverState.AnalysisCode = 2 Or SolverState.AnalysisCode = 1 Or SolverState.AnalysisCode = 6) Then
                        stress(1, ie, igp, istage) = 0.0#
                        stress(2, ie, igp, istage) = 0.0#
                        stress(3, ie, igp, istage) = 0.0#
                        stress(4, ie, igp, istage) = 0.0#
                        strain(1, ie, igp, istage) = 0.0#
                        strain(2, ie, igp, istage) = 0.0#
                        strain(3, ie, igp, istage) = 0.0#
                        strain(4, ie, igp, istage) = 0.0#
                        ' The region match here uses resource string 20214, not the string used in
                        ' InitializeStresses.
                        If ModelData.Stages(ConfigState.StageStart).Region(ModelData.Elements(ie).RegionType) = ResourceStrings.GetString(20214) Then
                            nDim = 2
                            Select Case SolverState.Mode
                                Case 1
                                    nNodes = 3
                                    shape = New Double(3) {}
                                    dShape = New Double(2, 3) {}
                                    FillLinearShapeFunctions(dShape, shape, gaussCoords, igp)
                                    coords = New Double(3, 2) {}
                                Case 2
                                    nNodes = 6
                                    dShape = New Double(2, 6) {}
                                    shape = New Double(6) {}
                                    FillQuadraticShapeFunctions(dShape, shape, gaussCoords, igp)
                                    coords = New Double(6, 2) {}
                                Case 3
                                    nNodes = 4
                                    dShape = New Double(2, 4) {}
                                    shape = New Double(4) {}
                                    FiniteElementMath2.ComputeElementJacobian(dShape, shape, gaussCoords, igp)
                                    coords = New Double(4, 2) {}
                                Case 4
                                    nNodes = 8
                                    dShape = New Double(2, 8) {}
                                    shape = New Double(8) {}
                                    FillCubicShapeFunctions(dShape, shape, gaussCoords, igp)
                                    coords = New Double(8, 2) {}
                            End Select
                            For inode = 1 To nNodes
                                coords(inode, 1) = ModelData.Nodes(ModelData.Elements(ie).Nodes(inode)).XCoordinate
                                coords(inode, 2) = ModelData.Nodes(ModelData.Elements(ie).Nodes(inode)).YCoordinate
                            Next
                            MultiplyMatrixVector(shape, coords, nNodes, nDim, gaussPoint)
                            'Tensioni geostatiche iniziali
                            stress(2, ie, igp, istage) = (gaussPoint(2) - SolverState.Threshold) * ModelData.Materials(ModelData.Elements(ie).MaterialType).Density
                            stress(1, ie, igp, istage) = (gaussPoint(2) - SolverState.Threshold) * ModelData.Materials(ModelData.Elements(ie).MaterialType).Density * ModelData.Materials(ModelData.Elements(ie).MaterialType).K0
                            stress(4, ie, igp, istage) = stress(1, ie, igp, istage)
                            stress(3, ie, igp, istage) = 0.0#
                        End If
                    End If
                Next
            Next
        Next
    End Sub

End Module
