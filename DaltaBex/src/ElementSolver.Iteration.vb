' Runs a staged nonlinear analysis of the stage ConfigState.StageStart. It sizes the per-element
' arrays from SolverState.Mode, numbers the stage's nodes and degrees of freedom, and assembles
' the global stiffness and load vector, factoring the stiffness once. Each load step then repeats
' solve, convergence check and stress update until CheckConvergence reports convergence or
' maxIterations is hit, and appends one row to ModelData.ResultGrid18. With AdjustLoadFactor set
' and Height at most 0.999, the step's load factor comes from a grow-then-bisect search. After the
' last step, one output pass with SolverState.Pass = 1 writes nodal, segment, bolt, liner,
' geosynthetic and Gauss point results from the state that step left.
Imports DaltaBex.Solver

Partial Module ElementSolver

    ''' <summary>
    ''' This runs staged load steps for the current ConfigState.StageStart, recording one row per step in
    ''' ResultGrid18. In bisection mode (AdjustLoadFactor) it searches for the highest load that converges.
    ''' </summary>
    Public Sub RunIteration(ByRef stepCount As Integer, ByRef tolerance As Double, ByRef maxIterations As Integer, ByRef initialFactor As Double)
        Dim segmentForces(,) As Double, segmentForcesTotal(,) As Double
        ' loadLower and loadUpper bracket the bisection search, loadStep is its growth step and
        ' loadCurrent the factor being tried; they are used only when AdjustLoadFactor is set.
        Dim loadUpper As Double, loadStep As Double, loadLower As Double, loadCurrent As Double
        Dim gaussStress(,,) As Double, gaussStrain(,,) As Double
        Dim nodalState(,) As Double
        Dim elementCount As Integer, nodeCount As Integer
        Dim maxDisplacement As Double
        Dim j As Short
        Dim dofIndexX() As Integer, dofIndexY() As Integer
        Dim stressIncrements(,,) As Double
        Dim stiffness() As Double
        Dim connectivity(,) As Integer
        ' iteration starts at 0, so on step 1 the bisection branch sees iteration <> maxIterations
        ' and takes the growth path.
        Dim gaussPoints As Short, converged As Short, iteration As Short, extraDofs As Short, localNode As Short
        Dim linerForces(,) As Double, geoForces(,) As Double, geoForcesTotal(,) As Double
        Dim boltForcesTotal(,) As Double, boltForces(,) As Double
        Dim nodalValues() As Double
        Dim linerState(,) As Double, linerStrain(,) As Double
        Dim stage As Short
        Dim i As Integer, dofCount As Integer
        Dim residual() As Double, displacementIncrement() As Double, loadVector() As Double, loadFactors() As Double
        Dim diagonalPointers() As Integer
        Dim previousIncrement() As Double
        Dim loadIncrement As Double, convergenceNorm As Double
        Dim stepIndex As Short
        Dim nodalTotals() As Double
        Dim boltCount As Short
        Dim linerStress(,) As Double

        ' Mode 1 uses 1 Gauss point and 6 connectivity columns, Mode 2 uses 3 and 12, Mode 3 uses
        ' 4 and 8, and Mode 4 uses 4 and 16; any other Mode leaves gaussPoints at 0 and these
        ' arrays unallocated.
        Select Case SolverState.Mode
            Case 1
                gaussPoints = 1
                ReDim connectivity(SolverState.ElementCount, 6)
                ReDim nodalState(SolverState.ElementCount, gaussPoints)
                ReDim gaussStress(4, SolverState.ElementCount, gaussPoints)
                ReDim gaussStrain(4, SolverState.ElementCount, gaussPoints)
            Case 2
                gaussPoints = 3
                ReDim connectivity(SolverState.ElementCount, 12)
                ReDim nodalState(SolverState.ElementCount, gaussPoints)
                ReDim gaussStress(4, SolverState.ElementCount, gaussPoints)
                ReDim gaussStrain(4, SolverState.ElementCount, gaussPoints)
            Case 3
                gaussPoints = 4
                ReDim connectivity(SolverState.ElementCount, 8)
                ReDim nodalState(SolverState.ElementCount, gaussPoints)
                ReDim gaussStress(4, SolverState.ElementCount, gaussPoints)
                ReDim gaussStrain(4, SolverState.ElementCount, gaussPoints)
            Case 4
                gaussPoints = 4
                ReDim connectivity(SolverState.ElementCount, 16)
                ReDim nodalState(SolverState.ElementCount, gaussPoints)
                ReDim gaussStress(4, SolverState.ElementCount, gaussPoints)
                ReDim gaussStrain(4, SolverState.ElementCount, gaussPoints)
        End Select

        ' This first dofCount counts every node and sizes nodalTotals and nodalValues; it is
        ' replaced later by the stage-local count.
        dofCount = 2 * SolverState.NodeCount
        ReDim nodalTotals(dofCount)
        FiniteElementMath.ZeroVector(nodalTotals, dofCount)
        ReDim nodalValues(dofCount)
        FiniteElementMath.ZeroVector(nodalValues, dofCount)
        FiniteElementMath.InitializeStresses(gaussStress, gaussStrain, gaussPoints, SolverState.ElementCount)

        For i = 1 To UBound(nodalState, 1)
            For j = 1 To UBound(nodalState, 2)
                nodalState(i, j) = 0.0
            Next j
        Next i

        ReDim linerForces(UBound(ModelData.LinerElements, 1), 6)
        For i = 1 To UBound(ModelData.LinerElements, 1)
            For j = 1 To 6
                linerForces(i, j) = 0.0
            Next j
        Next i

        ' Only bolts whose ModelType matches the resource string get rows, packed into rows 1 to
        ' boltCount, so a bolt's row need not equal its index in BoltElements.
        ReDim boltForces(UBound(ModelData.BoltElements, 1), 2)
        ReDim boltForcesTotal(UBound(ModelData.BoltElements, 1), 2)
        boltCount = 0
        For i = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(i).ModelType = ResourceStrings.GetString(18457) Then
                boltCount = boltCount + 1
                For j = 1 To 2
                    boltForces(boltCount, j) = 0.0
                    boltForcesTotal(boltCount, j) = 0.0
                Next j
            End If
        Next i

        ReDim geoForces(UBound(ModelData.GeosyntheticElements, 1), 2)
        ReDim geoForcesTotal(UBound(ModelData.GeosyntheticElements, 1), 2)
        For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
            For j = 1 To 2
                geoForces(i, j) = 0.0
                geoForcesTotal(i, j) = 0.0
            Next j
        Next i

        ReDim linerStrain(UBound(ModelData.LinerElements, 1), 2)
        ReDim linerStress(UBound(ModelData.LinerElements, 1), 4)
        ReDim linerState(UBound(ModelData.LinerElements, 1), 6)
        For i = 1 To UBound(ModelData.LinerElements, 1)
            linerStrain(i, 1) = 0.0
            linerStrain(i, 2) = 0.0
            linerStress(i, 1) = 0.0
            linerStress(i, 2) = 0.0
            linerStress(i, 3) = 0.0
            linerStress(i, 4) = 0.0
        Next i

        ModelData.ResultGrid4 = Nothing
        ModelData.ResultGrid12 = Nothing
        stage = ConfigState.StageStart

        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If

        For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
            ElementShapeFunctions.Segments(i).Yielded = False
        Next i

        ' Segment force arrays are allocated for the stage this run analyses, StageStart.
        If stage = ConfigState.StageStart Then
            ReDim segmentForces(UBound(ElementShapeFunctions.Segments, 1), 6)
            ReDim segmentForcesTotal(UBound(ElementShapeFunctions.Segments, 1), 6)
            For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                For j = 1 To 2
                    segmentForces(i, j) = 0.0
                    segmentForcesTotal(i, j) = 0.0
                Next j
            Next i
        End If

        ' Six columns are reserved per stage, plus one extra row and column.
        ReDim ModelData.ResultGrid12(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1) + 1)
        ReDim ModelData.ResultGrid4(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1) + 1)
        ReDim ModelData.NodeNumbers(SolverState.NodeCount)

        SystemAssembler.NumberStageNodes(stage, nodeCount, elementCount)
        ReDim dofIndexX(nodeCount)
        ReDim dofIndexY(nodeCount)
        ReDim stressIncrements(4, gaussPoints, elementCount)
        ' Recomputed from the stage-local nodeCount that NumberStageNodes returns; everything from
        ' here on uses this count.
        dofCount = 2 * nodeCount
        SystemAssembler.ApplyFixedConstraints(nodeCount, SolverState.FixedNodeCount, dofIndexX, dofIndexY, stage)
        SystemAssembler.NumberDegreesOfFreedom(nodeCount, dofCount, dofIndexX, dofIndexY)
        ' SolverState.Total keeps the node-only count; the liner DOFs counted below are added to
        ' dofCount only, so they are not part of Total.
        SolverState.Total = dofCount
        SystemAssembler.BuildElementDofArrays(SolverState.Total, dofIndexX, dofIndexY)
        extraDofs = 0

        ' Each NodeLiners entry is counted at most once, because of Exit For, against the first
        ' liner active by this stage that ends at its local node. It adds 3 DOFs when its global
        ' node is beyond the Nodes array or unnumbered (LocalName 0), else 1.
        For i = 1 To UBound(ModelData.NodeLiners, 1)
            localNode = CShort(ModelData.NodeLiners(i).LocalNode)
            For j = 1 To UBound(ModelData.LinerElements, 1)
                If ModelData.LinerElements(j).Stage <= stage Then
                    If localNode = ModelData.LinerElements(j).LNodes(1) Or localNode = ModelData.LinerElements(j).LNodes(2) Then
                        If ModelData.NodeLiners(i).GlobalNode > UBound(ModelData.Nodes, 1) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName = 0 Then
                            extraDofs = extraDofs + 3
                        Else
                            extraDofs = extraDofs + 1
                        End If
                        Exit For
                    End If
                End If
            Next j
        Next i

        dofCount = dofCount + extraDofs
        ReDim residual(dofCount)
        ReDim displacementIncrement(dofCount)
        ReDim loadVector(dofCount)
        ReDim previousIncrement(dofCount)
        ' Index 0 holds the seed factor that step 1 reuses, so stepCount steps need stepCount + 1
        ' slots.
        ReDim loadFactors(stepCount + 1)
        Solver.FrmAnalysisEventManager.RaiseProgressBar2MaxChanged(maxIterations)
        Solver.FrmAnalysisEventManager.RaiseProgressBar2MinChanged(0)
        FiniteElementMath.ZeroVector(loadVector, dofCount)
        FiniteElementMath.ZeroVector(previousIncrement, dofCount)
        ReDim diagonalPointers(dofCount)
        ' Rank 3 is set before assembly and is passed again to AverageNodalForces at the end.
        SolverState.Stare = 3
        FemKernels.BuildGlobalSystem(gaussPoints, SolverState.Stare, elementCount, dofCount, stiffness, diagonalPointers, loadVector, connectivity, dofIndexX, dofIndexY, SolverState.SteadyState, stage, nodalState)
        SystemAssembler.CollectExcavationLoads(stage, gaussPoints, SolverState.Stare, dofIndexX, dofIndexY, gaussStress, loadVector)
        SystemAssembler.ApplyNodalLoads(SolverState.LoadCount, dofIndexX, dofIndexY, loadVector, stage)
        ' Surface loads are added only for SeismicForceEvaluation 2 when this stage's seismic action matches.
        If ConfigState.SeismicForceEvaluation = 2 And ModelData.SeismicStages(stage).Action = ResourceStrings.GetString(18438) Then
            SystemAssembler.AssembleSurfaceLoads(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, dofIndexX, dofIndexY, loadVector)
        End If
        SystemAssembler.AssembleEdgeLoads(SolverState.DistributedLoadCount, dofIndexX, dofIndexY, loadVector, stage)
        ' Every contribution to stiffness must be made before CholeskyFactor, because the
        ' iterations below only call CholeskySolve against this one factorization.
        FemKernels.AccumulateStageLoads(SolverState.SpringCount, diagonalPointers, stiffness, dofIndexX, dofIndexY, stage)
        If SolverState.PrescribedCount <> 0 Then
            FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, diagonalPointers, stiffness, dofIndexX, dofIndexY, loadVector, stage)
        End If
        ' The stiffness is never reassembled inside the step loop, so all iterations of all steps
        ' solve with this factored matrix and the nonlinearity is carried only by the residual.
        LinearAlgebraKernels.CholeskyFactor(stiffness, diagonalPointers, dofCount)
        Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(Integer.MaxValue)

        ' LoadIncrement is a count of steps per unit factor: a value of 20 gives a step of 0.05. A
        ' zero value yields Double infinity, not an exception.
        loadIncrement = 1.0 / SolverState.LoadIncrement
        If Not SolverState.AdjustLoadFactor Then
            loadFactors(0) = initialFactor
        Else
            ' In bisection mode the seed is 10 * Height, the same size as loadStep below.
            loadFactors(0) = SolverState.Height * 10.0
        End If
        Solver.FrmAnalysisEventManager.RaiseProgressBar3MaxChanged(stepCount)
        If SolverState.AdjustLoadFactor Then
            loadStep = 10.0 * SolverState.Height
            loadLower = -loadStep
            loadUpper = 0.0
            loadCurrent = 0.0
        End If

        ' Without AdjustLoadFactor, the factors are initialFactor, initialFactor + loadIncrement,
        ' and so on; for example, 0.5 with LoadIncrement 10 gives 0.5, 0.6, 0.7.
        For stepIndex = 1 To stepCount
            If SolverState.AdjustLoadFactor Then
                ' A Height above 0.999 makes even bisection mode fall back to plain increments
                ' from the seed 10 * Height, and the bracket check at the end of the step can then
                ' never end the loop early.
                If SolverState.Height > 0.999 Then
                    If stepIndex > 1 Then
                        loadFactors(stepIndex) = loadFactors(stepIndex - 1) + loadIncrement
                    Else
                        loadFactors(stepIndex) = loadFactors(stepIndex - 1)
                    End If
                    loadCurrent = loadFactors(stepIndex)
                ElseIf iteration <> maxIterations Then
                    ' The gap between current and lower equals loadStep only while the search is
                    ' still growing; after the first halving it is smaller.
                    If loadCurrent - loadLower > 0.999 * loadStep Then
                        loadCurrent = loadUpper + loadStep
                        loadLower = loadUpper
                        loadUpper = loadCurrent
                    Else
                        loadLower = loadCurrent
                        loadCurrent = 0.5 * (loadLower + loadUpper)
                    End If
                ElseIf loadCurrent - loadLower > 0.999 * loadStep Then
                    loadCurrent = 0.5 * (loadLower + loadUpper)
                Else
                    ' The previous step failed during bisection, so the tried load becomes the new
                    ' upper bound.
                    loadUpper = loadCurrent
                    loadCurrent = 0.5 * (loadLower + loadUpper)
                End If
                loadFactors(stepIndex) = loadCurrent
            ElseIf stepIndex > 1 Then
                loadFactors(stepIndex) = loadFactors(stepIndex - 1) + loadIncrement
            Else
                loadFactors(stepIndex) = loadFactors(stepIndex - 1)
            End If

            Solver.FrmAnalysisEventManager.RaiseProgressBar3ValChanged(stepIndex)
            Solver.FrmAnalysisEventManager.RaiseLabel3TextChanged(ResourceStrings.GetString(18442) & stepIndex & ResourceStrings.GetString(18491) & Math.Round(loadFactors(stepIndex), 5))
            iteration = 0
            convergenceNorm = 0.0
            FiniteElementMath.ZeroVector(residual, dofCount)
            ' Stress increments, the residual and all Yielded flags are reset per step, so each
            ' step starts from the state left by earlier steps without leftovers from their
            ' iterations.
            ZeroTensorEntries(stressIncrements, 4, gaussPoints, elementCount)

            For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
                ModelData.GeosyntheticElements(i).Yielded = False
            Next i
            For i = 1 To UBound(ModelData.BoltElements, 1)
                ModelData.BoltElements(i).Yielded = False
            Next i
            For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                ElementShapeFunctions.Segments(i).Yielded = False
            Next i

            Do
                iteration = iteration + 1
                Solver.FrmAnalysisEventManager.RaiseProgressBar2ValChanged(iteration)
                Solver.FrmAnalysisEventManager.RaiseLabel2TextChanged(ResourceStrings.GetString(18897) & iteration & ResourceStrings.GetString(18909) & Math.Round(convergenceNorm, 7))
                ' displacementIncrement is filled from loadVector and residual and then solved in
                ' place against the factored stiffness.
                FiniteElementMath.AddVectorsChecked(loadVector, residual, displacementIncrement, dofCount)
                LinearAlgebraKernels.CholeskySolve(stiffness, displacementIncrement, diagonalPointers, dofCount)
                CheckConvergence(displacementIncrement, previousIncrement, dofCount, tolerance, converged, convergenceNorm)
                ' Forcing converged to 0 on the first pass means every step runs at least two
                ' iterations.
                If iteration = 1 Then converged = 0
                ' On the pass that will end the loop, the residual is cleared before
                ' UpdateElementStresses receives it.
                If converged = 1 Or iteration = maxIterations Then
                    FiniteElementMath.ZeroVector(residual, dofCount)
                End If
                ' Pass 2 marks the iteration calls; the final output calls below use Pass 1 and
                ' pass Nothing for the running totals.
                SolverState.Pass = 2
                ConvergenceControl(nodalValues, linerState, displacementIncrement, SolverState.NodeCount, dofIndexX, dofIndexY, stage)
                ElementShapeFunctions.BuildElementMatrices(stage, nodalValues, segmentForces, SolverState.Pass, segmentForcesTotal)
                ElementShapeFunctions.ComputeElementShapes(stage, nodalValues, boltForces, SolverState.Pass, boltForcesTotal)
                ElementShapeFunctions.AssembleYieldedElements(UBound(ModelData.GeosyntheticElements, 1), stage, displacementIncrement, geoForces, geoForcesTotal)
                UpdateElementStresses(stage, displacementIncrement, elementCount, connectivity, converged, iteration, maxIterations, residual, stressIncrements, loadFactors(stepIndex), gaussStress, gaussStrain, nodalState, segmentForcesTotal, boltForcesTotal, geoForcesTotal)
            Loop While converged <> 1 And iteration <> maxIterations

            ' Only the last iteration's increment is scanned, and column 2 stores its largest
            ' absolute value multiplied by 100.
            FindMaxAbs(displacementIncrement, dofCount, maxDisplacement)

            ' VB's ReDim Preserve can change only the last dimension, so rows are grown by copying
            ' into a new array; ResultGrid18 must already exist, and any rows past stepIndex are
            ' dropped.
            Dim oldGrid(,) As Object = ModelData.ResultGrid18
            Dim newGrid(stepIndex, ModelData.ResultGrid18.GetLength(1) - 1) As Object
            For row As Integer = 0 To Math.Min(newGrid.GetLength(0), oldGrid.GetLength(0)) - 1
                For col As Integer = 0 To Math.Min(newGrid.GetLength(1), oldGrid.GetLength(1)) - 1
                    newGrid(row, col) = oldGrid(row, col)
                Next col
            Next row
            ModelData.ResultGrid18 = newGrid

            ModelData.ResultGrid18(stepIndex, 0) = Math.Round(loadFactors(stepIndex), 4)
            ModelData.ResultGrid18(stepIndex, 2) = Math.Round(maxDisplacement * 100.0, 6)
            ModelData.ResultGrid18(stepIndex, 1) = iteration
            ' A step that used all maxIterations iterations is recorded as not converged, and
            ' without AdjustLoadFactor that ends the run.
            If iteration < maxIterations Then
                ModelData.ResultGrid18(stepIndex, 3) = ResourceStrings.GetString(18940)
            Else
                ModelData.ResultGrid18(stepIndex, 3) = ResourceStrings.GetString(18943)
                If Not SolverState.AdjustLoadFactor Then Exit For
            End If
            ' Bisection stops once the bracket is narrower than Height, which is one tenth of
            ' loadStep.
            If SolverState.AdjustLoadFactor AndAlso loadUpper - loadLower < SolverState.Height Then Exit For
        Next stepIndex

        ' Post-processing uses the displacement and stress state of the last step run, whether or
        ' not that step converged.
        AccumulateNodalResults(nodalTotals, displacementIncrement, SolverState.NodeCount, dofIndexX, dofIndexY, stage, linerStrain, linerStress)
        ConvergenceControl(nodalValues, linerState, displacementIncrement, SolverState.NodeCount, dofIndexX, dofIndexY, stage)
        BuildConnectivityTable(SolverState.NodeCount, dofIndexX, dofIndexY, nodalTotals, stage)
        SolverState.Pass = 1
        ElementShapeFunctions.BuildElementMatrices(stage, nodalValues, segmentForces, SolverState.Pass, Nothing)
        ElementShapeFunctions.ComputeElementShapes(stage, nodalValues, boltForces, SolverState.Pass, Nothing)
        ElementShapeFunctions.AssembleStageElements(UBound(ModelData.LinerElements, 1), nodalTotals, stage, linerStrain, linerStress, displacementIncrement, linerForces)
        ElementShapeFunctions.AssembleBarStage(UBound(ModelData.GeosyntheticElements, 1), nodalTotals, stage, displacementIncrement, geoForces)
        WriteElementResults(SolverState.Mode, elementCount, gaussPoints, gaussStress, gaussStrain, stage)
        ' Passes the same Stare value, 3, that was set before assembly.
        NodalAverages.AverageNodalForces(SolverState.Stare, SolverState.ElementCount, stage, 0)
        gaussStress = Nothing
    End Sub

End Module
