Friend Module ElementMatrixAssembler
    ''' <summary>
    ''' Computes the element conductivity matrix ke = Σ Bᵀ diag(kx, ky) B × detJ × weight over
    ''' nGauss points, one unknown (the head) per node, so ke is nNodes × nNodes. elementType 1–4
    ''' use the same node counts as Mode 1–4, with the quadrature and shape functions of
    ''' FiniteElementMath.BuildElementMatrices. kx and ky are the permeabilities of the hydraulic
    ''' material numbered like the element's MaterialType. An element flagged in
    ''' PlasticAnalysis.DryElements lies above the free surface, and its permeabilities are divided
    ''' by Penalty_Seepage (SolverState.Penalty_Seepage). iopt is 1, the conductivity matrix, at every call.
    ''' </summary>
    Public Sub AssembleElement(ByRef elementType As Short, ByRef nGauss As Short, ByRef element As Integer, ByRef coords(,) As Double, ByRef ke(,) As Double, ByRef iopt As Short)
        Dim detJ, factor, kx, ky As Double
        Dim nNodes, igp, nDim, i, j As Short
        Dim dShapeLocal(,) As Double, dShapeGlobal(,) As Double
        Dim shape() As Double
        Dim jacobian(2, 2) As Double
        Dim invJacobian(2, 2) As Double
        Dim gaussCoords(,) As Double
        Dim gaussWeights() As Double

        Select Case elementType
            Case 1
                nNodes = 3
            Case 2
                nNodes = 6
            Case 3
                nNodes = 4
            Case 4
                nNodes = 8
        End Select
        dShapeLocal = New Double(2, nNodes) {}
        dShapeGlobal = New Double(2, nNodes) {}
        shape = New Double(nNodes) {}
        nDim = 2

        kx = ModelData.HydraulicMaterials(ModelData.Elements(element).MaterialType).Permeability_X
        ky = ModelData.HydraulicMaterials(ModelData.Elements(element).MaterialType).Permeability_Y
        If PlasticAnalysis.DryElements IsNot Nothing AndAlso PlasticAnalysis.DryElements(element) Then
            kx = kx / SolverState.Penalty_Seepage
            ky = ky / SolverState.Penalty_Seepage
        End If

        gaussCoords = New Double(nGauss, 2) {}
        gaussWeights = New Double(nGauss) {}
        ' ke is cleared here because every Gauss point adds into it.
        FiniteElementMath.ZeroMatrixBlock(ke, nNodes, nNodes)

        If elementType = 1 Or elementType = 2 Then
            FiniteElementMath.SetTriangleQuadrature(gaussCoords, gaussWeights, nGauss)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussCoords, gaussWeights, nGauss)
        End If

        For igp = 1 To nGauss
            Select Case elementType
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(dShapeLocal, shape, gaussCoords, igp)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(dShapeLocal, shape, gaussCoords, igp)
            End Select
            FiniteElementMath.MultiplyMatrices(dShapeLocal, coords, jacobian, nDim, nNodes, nDim)
            FiniteElementMath.InvertTwoByTwo(jacobian, invJacobian, detJ)
            ' Row 1 of dShapeGlobal is dN/dx and row 2 is dN/dy: the two rows of B.
            FiniteElementMath.MultiplyMatrices(invJacobian, dShapeLocal, dShapeGlobal, nDim, nDim, nNodes)
            If elementType = 1 Or elementType = 2 Then
                ' Triangle weights sum to 1, and 0.5 scales them to the reference triangle area.
                factor = 0.5 * detJ * gaussWeights(igp)
            Else
                factor = detJ * gaussWeights(igp)
            End If
            For i = 1 To nNodes
                For j = 1 To nNodes
                    ke(i, j) = ke(i, j) + (kx * dShapeGlobal(1, i) * dShapeGlobal(1, j) + ky * dShapeGlobal(2, i) * dShapeGlobal(2, j)) * factor
                Next j
            Next i
        Next igp
    End Sub
End Module
