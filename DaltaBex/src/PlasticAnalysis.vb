Option Strict Off
Option Explicit On

Partial Friend Module PlasticAnalysis

    ''' <summary>
    ''' WaterStrategy 1 counterpart of ElementSolver.RunAnalysis: every stage is run in load
    ''' increments (AnalysisCode 6: LoadIncrement increments per stage; AnalysisCode 2: LoadIncrement before the StageStart stage,
    ''' stepCount at it, none after), each iterated to equilibrium on PlasticitySolver's stress
    ''' routines. tolerance is the residual relative to the load applied so far and maxIterations
    ''' caps the iterations per increment; an increment that reaches it ends the run.
    ''' </summary>
    Public Sub RunAnalysis(ByRef stepCount As Short, ByRef tolerance As Single, ByRef maxIterations As Short)
        ' ratio carries over between iterations and increments, so each iteration label shows the
        ' value left by the previous pass, or zero before the first one.
        Dim maxDisplacement As Double, ratio As Double, loadFactor As Double, loadStep As Double
        ' strengthFactor starts at 1 in this routine and is handed by reference to every
        ' ComputeElementStresses call.
        Dim strengthFactor As Double = 1
        Dim segmentLoads(,) As Double, segmentForces(,) As Double
        Dim stresses(,,) As Double, initialStresses(,,) As Double
        Dim strainState(,) As Double
        Dim steering(,) As Integer, diagonalPointers() As Integer
        Dim stiffness() As Double, scratch() As Double
        Dim prescribedValues() As Double
        Dim linerResults(,) As Double, linerForces(,) As Double, linerEndForces(,) As Double, linerMoments(,) As Double
        Dim geoLoads(,) As Double, geoForces(,) As Double, boltLoads(,) As Double, boltForces(,) As Double
        Dim nodalDisplacements() As Double, totalDisplacements() As Double, accumulatedDisplacements() As Double
        Dim residual() As Double, internalForces() As Double, startForces() As Double, displacements() As Double
        Dim appliedLoads() As Double, baseLoads() As Double
        Dim nodeCount As Integer, elementCount As Integer, equationCount As Integer
        Dim i As Integer, j As Integer, elem As Integer
        Dim stage As Short, increment As Short, incrementCount As Short, iteration As Short, converged As Short
        Dim gaussPoints As Short, elementDofs As Short, extraDofs As Short, localNode As Short
        Dim stopped As Boolean

        ' Mode fixes the integration points and equations per element, as in RunSolverIterations.
        Select Case SolverState.Mode
            ' A Mode outside 1 to 4 leaves gaussPoints and elementDofs at zero, so every per-point
            ' and per-element array below has only its zero slot.
            Case 1
                gaussPoints = 1
                elementDofs = 6
            Case 2
                gaussPoints = 3
                elementDofs = 12
            Case 3
                gaussPoints = 4
                elementDofs = 8
            Case 4
                gaussPoints = 4
                elementDofs = 16
        End Select
        ' Stresses and strain states are sized once for the whole mesh and never reallocated, so
        ' the stresses one stage ends with are the ones the next stage starts from; the first
        ' index runs over four stress components.
        ReDim stresses(4, SolverState.ElementCount, gaussPoints)
        ReDim initialStresses(4, SolverState.ElementCount, gaussPoints)
        ReDim strainState(SolverState.ElementCount, gaussPoints)
        ReDim steering(SolverState.ElementCount, elementDofs)

        ' Node-ordered vectors: nodalDisplacements keeps the running total in cm over every
        ' increment and stage, totalDisplacements the latest increment in m for the members.
        ReDim nodalDisplacements(2 * SolverState.NodeCount)
        ReDim totalDisplacements(2 * SolverState.NodeCount)
        FiniteElementMath.InitializeStresses(stresses, initialStresses, gaussPoints, SolverState.ElementCount)

        ' Member result arrays are also sized once, one row per liner, bolt or geosynthetic
        ' element, and keep their values from stage to stage.
        ReDim linerResults(UBound(ModelData.LinerElements, 1), 6)
        ReDim linerForces(UBound(ModelData.LinerElements, 1), 6)
        ReDim linerEndForces(UBound(ModelData.LinerElements, 1), 2)
        ReDim linerMoments(UBound(ModelData.LinerElements, 1), 4)
        ReDim boltLoads(UBound(ModelData.BoltElements, 1), 2)
        ReDim boltForces(UBound(ModelData.BoltElements, 1), 2)
        ReDim geoLoads(UBound(ModelData.GeosyntheticElements, 1), 2)
        ReDim geoForces(UBound(ModelData.GeosyntheticElements, 1), 2)

        ' Both segment grids are cleared here and reallocated at the top of each stage, with six
        ' columns per stage and one row more than there are segments.
        ModelData.ResultGrid4 = Nothing
        ModelData.ResultGrid12 = Nothing
        ' Modes 1 and 2 build the segment list through ElementShapeFunctions and the other modes
        ' through BeamGeometry; in both cases the code after this reads
        ' ElementShapeFunctions.Segments.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If
        ' Every segment starts the run unyielded, and nothing here resets the flag between stages.
        For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
            ElementShapeFunctions.Segments(i).Yielded = False
        Next i
        ReDim segmentLoads(UBound(ElementShapeFunctions.Segments, 1), 6)
        ReDim segmentForces(UBound(ElementShapeFunctions.Segments, 1), 6)

        For stage = 1 To UBound(ModelData.Stages, 1)
            ReDim ModelData.ResultGrid12(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1))
            ReDim ModelData.ResultGrid4(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1))
            ' A fresh, zeroed NodeNumbers array lets NumberStageNodes number only this stage's
            ' nodes, and a LocalName of zero then marks a node that is absent from the stage.
            ReDim ModelData.NodeNumbers(SolverState.NodeCount)
            SystemAssembler.NumberStageNodes(stage, nodeCount, elementCount)
            ReDim ConfigState.Codes(nodeCount)
            ReDim ConfigState.Sequence(nodeCount)
            ' Each active node starts with two displacement equations. SolverState.Total takes the
            ' count as NumberDegreesOfFreedom leaves it, before the liner equations below are
            ' added.
            equationCount = 2 * nodeCount
            SystemAssembler.ApplyFixedConstraints(nodeCount, SolverState.FixedNodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
            SystemAssembler.NumberDegreesOfFreedom(nodeCount, equationCount, ConfigState.Codes, ConfigState.Sequence)
            SolverState.Total = equationCount
            SystemAssembler.BuildElementDofArrays(SolverState.Total, ConfigState.Codes, ConfigState.Sequence)

            ' Liner nodes active at this stage add 3 equations off the mesh and 1 on it.
            extraDofs = 0
            ' Each liner node is counted once, through the first liner element active by this
            ' stage that ends at it. A node off the mesh, or on a mesh node outside the stage,
            ' brings three equations, and one on an active mesh node brings one beyond its two.
            ' For example, a liner ending at one active mesh node and one free node adds 1 + 3 =
            ' 4.
            For i = 1 To UBound(ModelData.NodeLiners, 1)
                localNode = ModelData.NodeLiners(i).LocalNode
                For j = 1 To UBound(ModelData.LinerElements, 1)
                    If ModelData.LinerElements(j).Stage <= stage Then
                        If localNode = ModelData.LinerElements(j).LNodes(1) Or localNode = ModelData.LinerElements(j).LNodes(2) Then
                            ' OrElse stops NodeNumbers from being indexed with a global node
                            ' number beyond the mesh.
                            If ModelData.NodeLiners(i).GlobalNode > UBound(ModelData.Nodes, 1) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName = 0 Then
                                extraDofs += 3
                            Else
                                extraDofs += 1
                            End If
                            Exit For
                        End If
                    End If
                Next j
            Next i
            ' Every load and displacement vector of the stage is sized to the full count, liner
            ' equations included, and starts at zero.
            equationCount = equationCount + extraDofs
            ReDim residual(equationCount)
            ReDim baseLoads(equationCount)
            ReDim internalForces(equationCount)
            ReDim startForces(equationCount)
            ReDim displacements(equationCount)
            ReDim appliedLoads(equationCount)
            ReDim accumulatedDisplacements(equationCount)

            Solver.FrmAnalysisEventManager.RaiseProgressBar2MaxChanged(maxIterations)
            Solver.FrmAnalysisEventManager.RaiseProgressBar2MinChanged(0)
            ' When PrescribedCount is zero, prescribedValues is never allocated and reaches the
            ' load and penalty routines as Nothing.
            If SolverState.PrescribedCount <> 0 Then
                ReDim prescribedValues(equationCount)
            End If

            ReDim diagonalPointers(equationCount)
            ' Stare is set to 3 before both the assembly and the excavation pass, which receive
            ' it. BuildGlobalSystem returns the stiffness with its diagonal pointers, the element
            ' equation map steering, and the assembled stage loads in residual.
            SolverState.Stare = 3
            FemKernels.BuildGlobalSystem(gaussPoints, SolverState.Stare, elementCount, equationCount, stiffness, diagonalPointers, residual, steering, ConfigState.Codes, ConfigState.Sequence, SolverState.SteadyState, stage, strainState)
            ' Excavation loads from the current stresses are added to the same vector, and the sum
            ' is saved in baseLoads, the full stage load that every increment scales.
            SystemAssembler.CollectExcavationLoads(stage, gaussPoints, SolverState.Stare, ConfigState.Codes, ConfigState.Sequence, stresses, residual)
            FiniteElementMath.CopyVectorRange(residual, baseLoads, equationCount)

            ' The internal forces of the stresses the stage starts from: residuals then measure
            ' only what this stage adds. scratch takes the stiffness a UpdateStiffness 1 pass assembles.
            ReDim scratch(UBound(stiffness, 1))
            ' displacements is still all zero at this point. The forces returned in startForces
            ' are added back into every residual of the stage.
            PlasticitySolver.ComputeElementStresses(stage, scratch, diagonalPointers, displacements, elementCount, steering, stresses, converged, iteration, maxIterations, startForces, strengthFactor, strainState, segmentForces, boltForces, geoForces)

            ' Springs and support penalties complete the matrix before CholeskyFactor overwrites
            ' it with its factor. Unless UpdateStiffness is 1, this one factor serves every solve
            ' of the stage.
            FemKernels.AccumulateStageLoads(SolverState.SpringCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, stage)
            If SolverState.PrescribedCount <> 0 Then
                FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, prescribedValues, stage)
            End If
            LinearAlgebraKernels.CholeskyFactor(stiffness, diagonalPointers, equationCount)

            ' Increments per stage and their size follow RunAnalysis.
            If SolverState.AnalysisCode = 6 Then incrementCount = CShort(SolverState.LoadIncrement)
            ' Example for AnalysisCode 2 with StageStart 3, LoadIncrement 5 and stepCount 10:
            ' stages 1 and 2 run 5 increments, stage 3 runs 10, and later stages run none. Any
            ' other AnalysisCode except 6 leaves incrementCount as the previous stage set it,
            ' which is zero on the first stage.
            If SolverState.AnalysisCode = 2 Then
                If stage < ConfigState.StageStart Then incrementCount = CShort(SolverState.LoadIncrement)
                If stage = ConfigState.StageStart Then incrementCount = stepCount
                If stage > ConfigState.StageStart Then incrementCount = 0
            End If
            ' With geostatic stresses (GeoStaticStress 2) stage 1 only sets them up, as in RunAnalysis.
            If SolverState.GeoStaticStress = 2 And stage = 1 Then incrementCount = 0
            Solver.FrmAnalysisEventManager.RaiseProgressBar3MaxChanged(incrementCount)
            ' loadFactor restarts at zero in each stage. With zero increments the loop below is
            ' skipped, and the stage still writes its end-of-stage results.
            loadFactor = 0

            For increment = 1 To incrementCount
                If SolverState.AdjustLoadFactor And increment > 1 Then
                    ' With AdjustLoadFactor, the step is scaled by the square root of Code over
                    ' the iterations the previous increment took. With Code 4, a previous count of
                    ' 16 halves the step and a count of 1 doubles it.
                    loadStep = Math.Sqrt(SolverState.Code / iteration) * loadStep
                Else
                    ' Without AdjustLoadFactor every step is 1 / LoadIncrement, so LoadIncrement
                    ' increments reach a factor of 1. At StageStart with stepCount 10 and
                    ' LoadIncrement 5, the factor ends at 2.
                    loadStep = 1 / SolverState.LoadIncrement
                End If
                loadFactor = loadFactor + loadStep
                Solver.FrmAnalysisEventManager.RaiseProgressBar3ValChanged(increment)
                Solver.FrmAnalysisEventManager.RaiseLabel3TextChanged(ResourceStrings.GetString(19960) & CStr(stage) & ResourceStrings.GetString(19947) & CStr(increment) & ResourceStrings.GetString(19849) & CStr(Math.Round(loadFactor, 4)))

                ' appliedLoads holds the stage load times loadFactor, the target of the residual;
                ' displacements starts with this increment's share as the first right-hand side.
                FiniteElementMath.ZeroVector(residual, equationCount)
                ElementSolver.ScaleVectorElements(appliedLoads, baseLoads, equationCount, loadFactor)
                ElementSolver.ScaleVectorElements(displacements, baseLoads, equationCount, loadStep)
                ' Nodal, seismic and distributed loads are each added twice: scaled by the total
                ' factor into appliedLoads, and by the step into the first right-hand side.
                ElementSolver.AccumulateNodalLoads(SolverState.LoadCount, SolverState.PrescribedCount, ConfigState.Codes, ConfigState.Sequence, appliedLoads, prescribedValues, loadFactor, stage)
                ElementSolver.AccumulateNodalLoads(SolverState.LoadCount, SolverState.PrescribedCount, ConfigState.Codes, ConfigState.Sequence, displacements, prescribedValues, loadStep, stage)
                ' Modal seismic forces are added only when SeismicForceEvaluation is 2 and the
                ' stage's action matches the resource string.
                If ConfigState.SeismicForceEvaluation = 2 And ModelData.SeismicStages(stage).Action = ResourceStrings.GetString(20210) Then
                    ElementSolver.AccumulateElementForces(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, ConfigState.Codes, ConfigState.Sequence, appliedLoads, loadFactor)
                    ElementSolver.AccumulateElementForces(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, ConfigState.Codes, ConfigState.Sequence, displacements, loadStep)
                End If
                ElementSolver.AssembleTriangleLoads(SolverState.DistributedLoadCount, ConfigState.Codes, ConfigState.Sequence, appliedLoads, stage, loadFactor)
                ElementSolver.AssembleTriangleLoads(SolverState.DistributedLoadCount, ConfigState.Codes, ConfigState.Sequence, displacements, stage, loadStep)
                ' accumulatedDisplacements sums the corrections of this increment only.
                FiniteElementMath.ZeroVector(accumulatedDisplacements, equationCount)

                iteration = 0
                Do
                    iteration += 1
                    Solver.FrmAnalysisEventManager.RaiseProgressBar2ValChanged(iteration)
                    Solver.FrmAnalysisEventManager.RaiseLabel2TextChanged(ResourceStrings.GetString(20202) & CStr(iteration) & ResourceStrings.GetString(20118) & CStr(Math.Round(ratio, 7)))
                    ' On the first iteration residual is still zero, so the right-hand side is the
                    ' increment's load share. Later iterations solve for the out-of-balance
                    ' residual alone.
                    If iteration <> 1 Then
                        FiniteElementMath.ZeroVector(displacements, equationCount)
                    End If
                    FiniteElementMath.AddVectorsChecked(displacements, residual, displacements, equationCount)
                    ' Solving in place turns displacements into this iteration's correction, using
                    ' whichever factor stiffness currently holds.
                    LinearAlgebraKernels.CholeskySolve(stiffness, displacements, diagonalPointers, equationCount)
                    FiniteElementMath.ZeroVector(residual, equationCount)
                    FiniteElementMath.ZeroVector(internalForces, equationCount)
                    ' Clearing the matrix lets the element pass assemble a fresh tangent into it.
                    ' Residual and internal forces are cleared above so that the same pass can
                    ' refill them.
                    If ConfigState.UpdateStiffness = 1 Then
                        FiniteElementMath.ZeroVector(stiffness, UBound(stiffness, 1))
                    End If

                    ' Pass 2 marks the calls made inside iterations, which also receive their
                    ' force arrays. The end-of-stage calls use Pass 1 with Nothing.
                    SolverState.Pass = 2
                    ' The correction is added to the running total. Its sum over the increment
                    ' then passes through ConvergenceControl into totalDisplacements for the
                    ' member routines that follow.
                    ElementSolver.AccumulateNodalResults(nodalDisplacements, displacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage, linerEndForces, linerMoments)
                    FiniteElementMath.AddVectorsChecked(accumulatedDisplacements, displacements, accumulatedDisplacements, equationCount)
                    ElementSolver.ConvergenceControl(totalDisplacements, linerForces, accumulatedDisplacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
                    ElementShapeFunctions.BuildElementMatrices(stage, totalDisplacements, segmentLoads, SolverState.Pass, segmentForces)
                    ElementShapeFunctions.ComputeElementShapes(stage, totalDisplacements, boltLoads, SolverState.Pass, boltForces)
                    ElementShapeFunctions.AssembleYieldedElements(UBound(ModelData.GeosyntheticElements, 1), stage, accumulatedDisplacements, geoLoads, geoForces)
                    ' This pass puts the internal forces of the updated stresses into
                    ' internalForces and, with UpdateStiffness 1, the tangent into stiffness.
                    PlasticitySolver.ComputeElementStresses(stage, stiffness, diagonalPointers, displacements, elementCount, steering, stresses, converged, iteration, maxIterations, internalForces, strengthFactor, strainState, segmentForces, boltForces, geoForces)

                    ' With UpdateStiffness = 1 the tangent just assembled gets the springs and supports and is
                    ' factored; otherwise the stage's factor is reused.
                    If ConfigState.UpdateStiffness = 1 Then
                        FemKernels.AccumulateStageLoads(SolverState.SpringCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, stage)
                        If SolverState.PrescribedCount <> 0 Then
                            FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, prescribedValues, stage)
                        End If
                        LinearAlgebraKernels.CholeskyFactor(stiffness, diagonalPointers, equationCount)
                    End If

                    ' The residual is applied minus internal plus start, written only for
                    ' equations named by some element's steering row; the rest keep the zero set
                    ' above. For example, applied 100, internal 140 and start 50 give 10.
                    For elem = 1 To elementCount
                        For i = 1 To elementDofs
                            If steering(elem, i) <> 0 Then
                                residual(steering(elem, i)) = appliedLoads(steering(elem, i)) - internalForces(steering(elem, i)) + startForces(steering(elem, i))
                            End If
                        Next i
                    Next elem

                    converged = 0
                    ' The ratio compares the residual norm with the applied load norm. With
                    ' all-zero applied loads it is NaN or infinite and never falls below
                    ' tolerance, so the increment runs to maxIterations.
                    ratio = ComputeVectorNorm(residual, equationCount) / ComputeVectorNorm(appliedLoads, equationCount)
                    ' The first iteration never counts as converged, so each increment takes at
                    ' least two iterations. With maxIterations of 1, the increment stops
                    ' unconverged after one.
                    If iteration <> 1 And ratio < tolerance Then
                        converged = 1
                    End If
                Loop While converged = 0 And iteration <> maxIterations

                ' ResetDisplacementsToZero: stage 1 leaves no displacements behind.
                If SolverState.ResetDisplacementsToZero And stage = 1 Then
                    FiniteElementMath.ZeroVector(nodalDisplacements, 2 * SolverState.NodeCount)
                End If
                ' maxDisplacement comes from the running total over all stages, in cm.
                ElementSolver.FindMaxAbs(nodalDisplacements, 2 * SolverState.NodeCount, maxDisplacement)

                ' One row per increment, as in RunAnalysis: load factor, iterations, largest total
                ' displacement (cm) and status.
                Dim oldGrid(,) As Object = ModelData.ResultGrid18
                ' ResultGrid18 is regrown to rows 0 to increment with its column count kept.
                ' Because Array.Copy moves the contents in flat row-major order, the old rows stay
                ' in place.
                ReDim ModelData.ResultGrid18(increment, UBound(oldGrid, 2))
                Array.Copy(oldGrid, ModelData.ResultGrid18, Math.Min(oldGrid.Length, ModelData.ResultGrid18.Length))
                ModelData.ResultGrid18(increment, 0) = Math.Round(loadFactor, 4)
                ModelData.ResultGrid18(increment, 1) = iteration
                ModelData.ResultGrid18(increment, 2) = Math.Round(maxDisplacement, 6)
                If converged = 1 Then
                    ModelData.ResultGrid18(increment, 3) = ResourceStrings.GetString(20109)
                Else
                    ModelData.ResultGrid18(increment, 3) = ResourceStrings.GetString(20146)
                    ' An unconverged increment ends the increment loop here. The current stage
                    ' still writes its results, and the stage loop then exits.
                    stopped = True
                    Exit For
                End If
            Next increment

            ' End-of-stage output uses the last increment's displacement sum and the running
            ' totals. With no increments, the sum is zero and the totals are those of earlier
            ' stages.
            ElementSolver.ConvergenceControl(totalDisplacements, linerForces, accumulatedDisplacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
            ElementSolver.BuildConnectivityTable(SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, nodalDisplacements, stage)
            SolverState.Pass = 1
            ElementShapeFunctions.BuildElementMatrices(stage, totalDisplacements, segmentLoads, SolverState.Pass, Nothing)
            ElementShapeFunctions.ComputeElementShapes(stage, totalDisplacements, boltLoads, SolverState.Pass, Nothing)
            ElementShapeFunctions.AssembleStageElements(UBound(ModelData.LinerElements, 1), nodalDisplacements, stage, linerEndForces, linerMoments, accumulatedDisplacements, linerResults)
            ElementShapeFunctions.AssembleBarStage(UBound(ModelData.GeosyntheticElements, 1), nodalDisplacements, stage, accumulatedDisplacements, geoLoads)
            ElementSolver.WriteElementResults(SolverState.Mode, elementCount, gaussPoints, stresses, initialStresses, stage)
            NodalAverages.AverageNodalForces(SolverState.Stare, SolverState.ElementCount, stage, 0)
            If stopped Then Exit For
        Next stage
    End Sub

    ''' <summary>Euclidean norm of v(1) to v(n).</summary>
    Public Function ComputeVectorNorm(ByRef v() As Double, ByRef n As Integer) As Double
        ' Index 0 is left out, and an n of zero gives 0.
        Dim i As Integer
        Dim sum As Double = 0
        For i = 1 To n
            sum = sum + v(i) * v(i)
        Next i
        Return Math.Sqrt(sum)
    End Function

    ''' <summary>
    ''' Von Mises flow vector (1.5 / equivStress) · M2 · stress, M2 from BuildInvariantMatrices.
    ''' </summary>
    Public Sub ComputeDeviatoricStress(ByRef stress() As Double, ByRef equivStress As Double, ByRef flow() As Double)
        Dim m1(4, 4) As Double, m2(4, 4) As Double, m3(4, 4) As Double
        Dim i As Short, j As Short
        ' flow is overwritten rather than added to. An equivStress of zero makes its components
        ' infinite or NaN.
        ElementSolver.BuildInvariantMatrices(stress, m1, m2, m3)
        For i = 1 To 4
            flow(i) = 0
            For j = 1 To 4
                flow(i) = flow(i) + 1.5 / equivStress * m2(i, j) * stress(j)
            Next j
        Next i
    End Sub

    ''' <summary>outer = (D·a)(D·a)ᵀ over indices 1 to 4.</summary>
    Public Sub BuildOuterProductMatrix(ByRef a() As Double, ByRef D(,) As Double, ByRef outer(,) As Double)
        ' da is zeroed by its Dim on every call, so the sums start from zero, and outer comes out
        ' symmetric. For example, D as the identity with a = (1, 0, 0, 0) gives outer(1,1) = 1 and
        ' zeros elsewhere.
        Dim da(4) As Double
        Dim i As Short, j As Short
        For i = 1 To 4
            For j = 1 To 4
                da(i) = da(i) + D(i, j) * a(j)
            Next j
        Next i
        For i = 1 To 4
            For j = 1 To 4
                outer(i, j) = da(i) * da(j)
            Next j
        Next i
    End Sub

    ''' <summary>D ← D − outer / denom in place: the elasto-plastic tangent.</summary>
    Public Sub SubtractScaledMatrix(ByRef D(,) As Double, ByRef outer(,) As Double, ByRef denom As Double)
        Dim i As Short, j As Short
        For i = 1 To 4
            For j = 1 To 4
                ' D is changed in place for the caller, and a denom of zero gives infinite
                ' entries.
                D(i, j) = D(i, j) - outer(i, j) / denom
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Von Mises tangent after the single radial correction of ComputeElementStresses: D becomes
    ''' the elasto-plastic tangent D − outer / denom, and its deviatoric part is damped by
    ''' 1 − yieldValue / equivStress, the share of the trial deviator the correction keeps. The
    ''' bulk part K·m·mᵀ (m = 1, 1, 0, 1; K = D(1,2) + 2/3·D(3,3)) stays elastic.
    ''' </summary>
    Public Sub ApplyDampedUpdate(ByRef D(,) As Double, ByRef outer(,) As Double, ByRef denom As Double, ByRef yieldValue As Double, ByRef equivStress As Double)
        ' The leading 0 pads index 0, so m(1) to m(4) are 1, 1, 0, 1, and the third component has
        ' no volumetric part.
        Dim m() As Double = {0, 1, 1, 0, 1}
        ' bulk is read from the elastic D before SubtractScaledMatrix changes it. For an isotropic
        ' D with the shear modulus in D(3,3) and the normal coupling term in D(1,2), this gives
        ' the bulk modulus.
        Dim bulk As Double = D(1, 2) + 2 * D(3, 3) / 3
        Dim i As Short, j As Short
        SubtractScaledMatrix(D, outer, denom)
        For i = 1 To 4
            For j = 1 To 4
                ' Each entry becomes (1 − r)·D(i,j) + r·bulk·m(i)·m(j), where r = yieldValue /
                ' equivStress. For example, r = 0.25 turns an entry into 0.75 of itself plus 0.25
                ' of bulk, and an entry in the third row or column into 0.75 of itself alone.
                D(i, j) = D(i, j) - yieldValue / equivStress * (D(i, j) - bulk * m(i) * m(j))
            Next j
        Next i
    End Sub
End Module
