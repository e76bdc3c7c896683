''' <summary>
''' Recovers element stresses and strains from a solved displacement vector and writes them, with
''' their principal values, into the result grids. RecoverStresses takes the stress-component count
''' and column band from the analysis type and stage. It takes the node, DOF and integration-point
''' counts from SolverState.Mode. For each element it gathers displacements and node coordinates,
''' builds the strain-displacement matrix at each integration point, and forms strain and then
''' stress. Each increment is added into the caller's running stresses and strains arrays, so every
''' call stacks onto earlier ones. Point values, a center average and principal values go to
''' ModelData.ResultGrid2 for stress and ResultGrid8 for strain.
''' </summary>
Module StressRecovery
    ''' <summary>
    ''' Six module-level values that both ResetExtremes and RecoverStresses set back to zero; they
    ''' keep no other state in this module.
    ''' </summary>
    Private extremeValue1, extremeValue2, extremeValue3, extremeValue4, extremeValue5, extremeValue6 As Double

    ''' <summary>
    ''' Sets all six extreme values to zero, the same clearing RecoverStresses does on entry, so
    ''' calling it before a recovery changes nothing for that recovery.
    ''' </summary>
    Sub ResetExtremes()
        extremeValue1 = 0
        extremeValue2 = 0
        extremeValue3 = 0
        extremeValue4 = 0
        extremeValue5 = 0
        extremeValue6 = 0
    End Sub

    ''' <summary>
    ''' Arrays are passed ByRef and indexed from 1. The stresses and strains arrays are indexed
    ''' (component, global element name, integration point) and must already hold the totals from
    ''' earlier stages, because this routine adds to them in place.
    ''' </summary>
    Sub RecoverStresses(ByRef analysisType As Short, ByRef displacements() As Double, ByRef codes() As Integer, ByRef indices() As Integer, ByRef elementCount As Integer, ByRef dofMap(,) As Integer, ByRef stresses(,,) As Double, ByRef strains(,,) As Double, ByRef stage As Integer, ByRef results(,) As Double)
        Dim radius As Double
        Dim columnOffset As Short
        Dim stressAtPoints(,), strainAtPoints(,) As Double
        Dim determinant As Double
        Dim stressCount, dofCount, pointCount, nodeCount As Short
        Dim gaussPoints(,) As Double
        Dim xi, eta, n1, n2, n3, n4 As Double
        Dim elementDisp() As Double
        Dim localDerivs(,), globalDerivs(,), elasticity(,) As Double
        Dim strain(), stress() As Double
        Dim principal(,) As Double
        Dim weights() As Double
        Dim nodeCoords(,) As Double
        Dim shapeValues() As Double
        Dim jacobian(2, 2), inverseJacobian(2, 2) As Double
        Dim k, elementIndex As Integer
        Dim p As Short
        Dim dimension As Short = 2
        Dim strainMatrix(,) As Double

        ' Analysis types 1 and 2 carry three components and types 3 carries four, which with four
        ' principal values gives 7 or 8 grid columns per stage. For example, type 1 at stage 2
        ' gives columnOffset 7, so that stage fills columns 8 to 14.
        Select Case analysisType
            Case 1
                stressCount = 3
                columnOffset = 7 * stage - 7
            Case 2
                stressCount = 3
                columnOffset = 7 * stage - 7
            Case 3
                stressCount = 4
                columnOffset = 8 * stage - 8
        End Select
        ' Upper bounds equal the counts, so each array has an unused slot 0 and the loops below
        ' run from 1 to the count.
        elasticity = New Double(stressCount, stressCount) {}
        strain = New Double(stressCount) {}
        stress = New Double(stressCount) {}
        ' Mode fixes the element's node count, with two DOFs per node: 3, 6, 4 or 8 nodes give 6,
        ' 12, 8 or 16 DOFs. An unlisted mode leaves both counts at zero.
        Select Case SolverState.Mode
            Case 1
                nodeCount = 3
                dofCount = 6
            Case 2
                nodeCount = 6
                dofCount = 12
            Case 3
                nodeCount = 4
                dofCount = 8
            Case 4
                nodeCount = 8
                dofCount = 16
        End Select
        shapeValues = New Double(nodeCount) {}
        nodeCoords = New Double(nodeCount, 2) {}
        elementDisp = New Double(dofCount) {}
        localDerivs = New Double(2, nodeCount) {}
        globalDerivs = New Double(2, nodeCount) {}
        strainMatrix = New Double(stressCount, dofCount) {}
        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1MaxChanged(elementCount)
        ' These extremes are cleared at the start of every call, the same way ResetExtremes
        ' clears them.
        extremeValue1 = 0
        extremeValue2 = 0
        extremeValue3 = 0
        extremeValue4 = 0
        extremeValue5 = 0
        extremeValue6 = 0
        ' Modes 1 and 2 fill points and weights from the triangle quadrature routine, and modes 3
        ' and 4 from FiniteElementMath2. Each has its own point count, and both stressAtPoints and
        ' strainAtPoints are sized to match.
        Select Case SolverState.Mode
            Case 1
                pointCount = 1
                stressAtPoints = New Double(pointCount, stressCount) {}
                strainAtPoints = New Double(pointCount, stressCount) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, pointCount)
            Case 2
                pointCount = 3
                stressAtPoints = New Double(pointCount, stressCount) {}
                strainAtPoints = New Double(pointCount, stressCount) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, pointCount)
            Case 3
                pointCount = 4
                stressAtPoints = New Double(pointCount, stressCount) {}
                strainAtPoints = New Double(pointCount, stressCount) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, pointCount)
            Case 4
                pointCount = 4
                stressAtPoints = New Double(pointCount, stressCount) {}
                strainAtPoints = New Double(pointCount, stressCount) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, pointCount)
        End Select
        ' Rows 1 to 4 hold, per integration point, the two principal values, the principal angle
        ' and a fourth derived value. The array is reused for stress and then for strain.
        principal = New Double(4, pointCount) {}
        For elementIndex = 1 To elementCount
            ' The elasticity matrix is rebuilt for each element from the two SolverState.Matrix
            ' entries of that element's material type. Which fill routine is used depends only on
            ' the analysis type.
            Select Case analysisType
                Case 1
                    FiniteElementMath.FillPlaneStressMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType))
                Case 2
                    FiniteElementMath.FillPlaneStrainMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType))
                Case 3
                    FiniteElementMath.FillSolidElasticityMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).MaterialType))
            End Select
            ' Writes the row labels in column 0. For mode 1 the block is a single row per element
            ' at (name - 1) * 1 + 2, so element 5 lands on row 6. Other modes reserve pointCount +
            ' 1 rows: one per integration point and one more for the center average, each labelled
            ' with the element name plus a resource suffix.
            Select Case SolverState.Mode
                Case 1
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName)
                Case 2
                    ' Mode 2 has three points, so rows start at (name - 1) * 4 + 2. Element 3 gets
                    ' rows 10 to 12 for points and row 13 for the average.
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
                Case 3
                    ' Modes 3 and 4 have four points, giving five rows per element. Element 2
                    ' starts at (2 - 1) * 5 + 2 = 7, with the average on row 11.
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19839)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19839)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
                Case 4
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19839)
                    ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19520)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19871)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19844)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19839)
                    ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(elementIndex).GlobalName) & ResourceStrings.GetString(19898)
            End Select
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1ValChanged(elementIndex)
            ' A zero entry in dofMap marks a DOF with no global equation, so its displacement is
            ' taken as zero rather than read from displacements(0).
            For k = 1 To dofCount
                If dofMap(elementIndex, k) <> 0 Then
                    elementDisp(k) = displacements(dofMap(elementIndex, k))
                Else
                    elementDisp(k) = 0
                End If
            Next k
            ' Coordinates are looked up through the element's global name and its node list, in
            ' the same node order as the shape functions use.
            For k = 1 To nodeCount
                nodeCoords(k, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).Nodes(k)).XCoordinate
                nodeCoords(k, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elementIndex).GlobalName).Nodes(k)).YCoordinate
            Next k
            ' The shape routine fills local derivatives and shape values for point k. The code
            ' then forms the Jacobian from them, inverts it, and maps the local derivatives to
            ' global x and y derivatives.
            For k = 1 To pointCount
                Select Case SolverState.Mode
                    Case 1
                        FiniteElementMath.FillLinearShapeFunctions(localDerivs, shapeValues, gaussPoints, k)
                    Case 2
                        FiniteElementMath.FillQuadraticShapeFunctions(localDerivs, shapeValues, gaussPoints, k)
                    Case 3
                        FiniteElementMath2.ComputeElementJacobian(localDerivs, shapeValues, gaussPoints, k)
                    Case 4
                        FiniteElementMath.FillCubicShapeFunctions(localDerivs, shapeValues, gaussPoints, k)
                End Select
                ' The Jacobian is the 2 by nodeCount derivative matrix times the nodeCount by 2
                ' coordinate matrix.
                FiniteElementMath.MultiplyMatrices(localDerivs, nodeCoords, jacobian, dimension, nodeCount, dimension)
                ' The determinant is returned but never tested here. A degenerate element goes
                ' straight into the inverse with no check.
                FiniteElementMath.InvertTwoByTwo(jacobian, inverseJacobian, determinant)
                FiniteElementMath.MultiplyMatrices(inverseJacobian, localDerivs, globalDerivs, dimension, dimension, nodeCount)
                ' The strain-displacement matrix is reused for every point and element. It is
                ' cleared first so that entries left from the previous point do not survive into
                ' the new one.
                FiniteElementMath.ZeroMatrixBlock(strainMatrix, stressCount, dofCount)
                Select Case analysisType
                    Case 1
                        FiniteElementMath.TransposeMatrix(strainMatrix, globalDerivs, nodeCount)
                    Case 2
                        FiniteElementMath.TransposeMatrix(strainMatrix, globalDerivs, nodeCount)
                    Case 3
                        ' The same B as the stiffness (FiniteElementMath.BuildElementMatrices): the
                        ' radial row only with AnalysisCode 1.
                        If SolverState.AnalysisCode = 1 Then
                            FiniteElementMath.AccumulateWeightedDot(strainMatrix, globalDerivs, shapeValues, nodeCoords, radius, nodeCount)
                        Else
                            FiniteElementMath.TransposeMatrix(strainMatrix, globalDerivs, nodeCount)
                        End If
                End Select
                ' The strain increment is the strain-displacement matrix times the element
                ' displacements. The stress increment is the elasticity matrix times that strain.
                FemKernels.MultiplyMatrixVector(strainMatrix, elementDisp, stressCount, dofCount, strain)
                FemKernels.MultiplyMatrixVector(elasticity, strain, stressCount, stressCount, stress)
                ' Each increment is added to the stored total for this element and point, and the
                ' total is written back. Running the same stage twice therefore counts its
                ' displacements twice.
                For p = 1 To stressCount
                    strainAtPoints(k, p) = strain(p) + strains(p, ModelData.LocalElements(elementIndex).GlobalName, k)
                    strains(p, ModelData.LocalElements(elementIndex).GlobalName, k) = strainAtPoints(k, p)
                Next p
                For p = 1 To stressCount
                    stressAtPoints(k, p) = stress(p) + stresses(p, ModelData.LocalElements(elementIndex).GlobalName, k)
                    stresses(p, ModelData.LocalElements(elementIndex).GlobalName, k) = stressAtPoints(k, p)
                Next p
            Next k
            ' Point p, counting from 0, goes to row start + p. Column k + columnOffset puts each
            ' component in its stage's band, the same in both grids.
            For k = 1 To stressCount
                For p = 0 To pointCount - 1
                    If SolverState.Mode <> 1 Then
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + p, k + columnOffset) = stressAtPoints(p + 1, k)
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + p, k + columnOffset) = strainAtPoints(p + 1, k)
                    Else
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2 + p, k + columnOffset) = stressAtPoints(p + 1, k)
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2 + p, k + columnOffset) = strainAtPoints(p + 1, k)
                    End If
                Next p
            Next k
            ' Fills the extra center row from the point values. For mode 2 the weights 1/3, 1/3
            ' and 1/3 give the plain mean of the three points. Mode 1 has no extra row, so nothing
            ' is written.
            Select Case SolverState.Mode
                Case 2
                    xi = 1.0R / 3
                    eta = 1.0R / 3
                    For k = 1 To stressCount
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, k + columnOffset) = xi * stressAtPoints(1, k) + eta * stressAtPoints(2, k) + (1 - xi - eta) * stressAtPoints(3, k)
                    Next k
                    For k = 1 To stressCount
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 3, k + columnOffset) = xi * strainAtPoints(1, k) + eta * strainAtPoints(2, k) + (1 - xi - eta) * strainAtPoints(3, k)
                    Next k
                Case 3
                    xi = 0
                    eta = 0
                    ' At xi = eta = 0 each bilinear weight is 0.25, so the center row is the plain
                    ' mean of the four point values.
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To stressCount
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, k + columnOffset) = n1 * stressAtPoints(1, k) + n2 * stressAtPoints(2, k) + n3 * stressAtPoints(3, k) + n4 * stressAtPoints(4, k)
                    Next k
                    For k = 1 To stressCount
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, k + columnOffset) = n1 * strainAtPoints(1, k) + n2 * strainAtPoints(2, k) + n3 * strainAtPoints(3, k) + n4 * strainAtPoints(4, k)
                    Next k
                Case 4
                    xi = 0
                    eta = 0
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To stressCount
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, k + columnOffset) = n1 * stressAtPoints(1, k) + n2 * stressAtPoints(2, k) + n3 * stressAtPoints(3, k) + n4 * stressAtPoints(4, k)
                    Next k
                    For k = 1 To stressCount
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + 4, k + columnOffset) = n1 * strainAtPoints(1, k) + n2 * strainAtPoints(2, k) + n3 * strainAtPoints(3, k) + n4 * strainAtPoints(4, k)
                    Next k
                Case 1
            End Select
            ' Principal stresses use components 1 to 3 as the two normal stresses and the shear:
            ' mean ± sqrt((s1 - s2)^2 + 4t^2) / 2. For s1 = 100, s2 = 0 and t = 0 this gives 100
            ' and 0.
            For p = 1 To pointCount
                principal(1, p) = (stressAtPoints(p, 1) + stressAtPoints(p, 2)) / 2 + 0.5 * System.Math.Sqrt((stressAtPoints(p, 1) - stressAtPoints(p, 2)) ^ 2 + 4 * stressAtPoints(p, 3) ^ 2)
                principal(2, p) = (stressAtPoints(p, 1) + stressAtPoints(p, 2)) / 2 - 0.5 * System.Math.Sqrt((stressAtPoints(p, 1) - stressAtPoints(p, 2)) ^ 2 + 4 * stressAtPoints(p, 3) ^ 2)
                ' When the two normal stresses are equal, the angle formula would divide by zero,
                ' so the angle is set to 0. Otherwise it is half the arctangent, converted to
                ' degrees, and lies strictly between -45 and 45.
                If stressAtPoints(p, 1) - stressAtPoints(p, 2) <> 0 Then
                    principal(3, p) = 0.5 * System.Math.Atan(2 * stressAtPoints(p, 3) / (stressAtPoints(p, 1) - stressAtPoints(p, 2))) * 180 / 3.1415927
                Else
                    principal(3, p) = 0
                End If
                ' The expression expands to sqrt(s1^2 - s1*s2 + s2^2 + 3t^2), the plane von Mises
                ' equivalent stress. For s1 = 100 and the rest zero it gives 100.
                principal(4, p) = System.Math.Sqrt((stressAtPoints(p, 1) + stressAtPoints(p, 2)) ^ 2 - 3 * (stressAtPoints(p, 1) * stressAtPoints(p, 2) - stressAtPoints(p, 3) ^ 2))
                ' The four principal values fill the columns just after the stress components in
                ' this stage's band, on the same row as the point.
                If SolverState.Mode <> 1 Then
                    For k = 1 To 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + p - 1, stressCount + k + columnOffset) = principal(k, p)
                    Next k
                Else
                    For k = 1 To 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2 + p - 1, stressCount + k + columnOffset) = principal(k, p)
                    Next k
                End If
            Next p
            Select Case SolverState.Mode
                Case 2
                    xi = 1.0R / 3
                    eta = 1.0R / 3
                    For k = 1 To 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = xi * principal(k, 1) + eta * principal(k, 2) + (1 - xi - eta) * principal(k, 3)
                    Next k
                Case 3
                    xi = 0
                    eta = 0
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = n1 * principal(k, 1) + n2 * principal(k, 2) + n3 * principal(k, 3) + n4 * principal(k, 4)
                    Next k
                Case 4
                    xi = 0
                    eta = 0
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = n1 * principal(k, 1) + n2 * principal(k, 2) + n3 * principal(k, 3) + n4 * principal(k, 4)
                    Next k
                Case 1
            End Select
            ' Uses the same principal formulas on the accumulated strains, with component 3 in the
            ' place of the shear term, and writes them to ResultGrid8.
            For p = 1 To pointCount
                principal(1, p) = (strainAtPoints(p, 1) + strainAtPoints(p, 2)) / 2 + 0.5 * System.Math.Sqrt((strainAtPoints(p, 1) - strainAtPoints(p, 2)) ^ 2 + 4 * strainAtPoints(p, 3) ^ 2)
                principal(2, p) = (strainAtPoints(p, 1) + strainAtPoints(p, 2)) / 2 - 0.5 * System.Math.Sqrt((strainAtPoints(p, 1) - strainAtPoints(p, 2)) ^ 2 + 4 * strainAtPoints(p, 3) ^ 2)
                If strainAtPoints(p, 1) - strainAtPoints(p, 2) <> 0 Then
                    principal(3, p) = 0.5 * System.Math.Atan(2 * strainAtPoints(p, 3) / (strainAtPoints(p, 1) - strainAtPoints(p, 2))) * 180 / 3.1415927
                Else
                    principal(3, p) = 0
                End If
                ' For strain, the fourth value is half of sqrt((e1 - e2)^2 + 4*e3^2), the radius
                ' term, rather than the equivalent-stress form used above.
                principal(4, p) = 0.5 * System.Math.Sqrt((strainAtPoints(p, 1) - strainAtPoints(p, 2)) ^ 2 + 4 * strainAtPoints(p, 3) ^ 2)
                If SolverState.Mode <> 1 Then
                    For k = 1 To 4
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + p - 1, stressCount + k + columnOffset) = principal(k, p)
                    Next k
                Else
                    For k = 1 To 4
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * pointCount + 2 + p - 1, stressCount + k + columnOffset) = principal(k, p)
                    Next k
                End If
            Next p
            ' Averages the strain principal values into the center row with the same weights used
            ' for stresses: 1/3 each for mode 2 and 0.25 each for modes 3 and 4.
            Select Case SolverState.Mode
                Case 2
                    xi = 1.0R / 3
                    eta = 1.0R / 3
                    For k = 1 To 4
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = xi * principal(k, 1) + eta * principal(k, 2) + (1 - xi - eta) * principal(k, 3)
                    Next k
                Case 3
                    xi = 0
                    eta = 0
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To 4
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = n1 * principal(k, 1) + n2 * principal(k, 2) + n3 * principal(k, 3) + n4 * principal(k, 4)
                    Next k
                Case 4
                    xi = 0
                    eta = 0
                    n1 = 0.25 * (1 - xi) * (1 - eta)
                    n2 = 0.25 * (1 + xi) * (1 - eta)
                    n3 = 0.25 * (1 + xi) * (1 + eta)
                    n4 = 0.25 * (1 - xi) * (1 + eta)
                    For k = 1 To 4
                        ModelData.ResultGrid8((ModelData.LocalElements(elementIndex).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, stressCount + k + columnOffset) = n1 * principal(k, 1) + n2 * principal(k, 2) + n3 * principal(k, 3) + n4 * principal(k, 4)
                    Next k
                Case 1
            End Select
        Next elementIndex
        ' After all elements are done, the first column of ResultGrid1 is given the node count,
        ' element count and LSB from SolverState.
        ModelData.ResultGrid1(1, 1) = SolverState.NodeCount
        ModelData.ResultGrid1(2, 1) = SolverState.ElementCount
        ModelData.ResultGrid1(3, 1) = SolverState.LSB
    End Sub

End Module
