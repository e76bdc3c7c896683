' Runs a strength-reduction stability analysis for one construction stage. RunSolverIterations
' numbers the stage's equations and assembles and factorises the global stiffness before any step.
' It then analyses the model again for a series of reduction factors, each starting from zero
' displacement and the initial stresses. Within a step it solves for displacement increments, lets
' the segment, bolt and geosynthetic routines compute member forces, and calls
' ComputeElementStresses to update integration-point stresses, internal forces and, when
' UpdateStiffness is 1, the tangent matrix. State is shared through SolverState, ConfigState,
' ModelData and ElementShapeFunctions.Segments, whose Yielded flags both routines read and write;
' each step's outcome becomes a row of ModelData.ResultGrid18.
Option Strict Off
Option Explicit On

Imports DaltaBex.Solver

Module PlasticitySolver

    ''' <summary>
    ''' Runs one stage's nonlinear analysis as a series of steps, each with its own strength
    ''' reduction factor. stepCount caps the steps, tolerance is the relative residual that counts
    ''' as converged, and maxIterations caps the equilibrium iterations per step. When
    ''' SolverState.AdjustLoadFactor is set, the factor is searched by bisection. Otherwise it rises by a
    ''' fixed increment until a step fails.
    ''' </summary>
    Public Sub RunSolverIterations(ByRef stepCount As Short, ByRef tolerance As Single, ByRef maxIterations As Short)
        ' maxDisplacement receives each step's largest absolute nodal displacement from FindMaxAbs
        ' and is written to column 2 of that step's ResultGrid18 row.
        Dim maxDisplacement As Double
        Dim segmentLoads(,) As Double, segmentForces(,) As Double
        Dim upperFactor As Double, factorStep As Double, lowerFactor As Double, trialFactor As Double
        Dim nodeCount As Integer, elementCount As Integer
        Dim stresses(,,) As Double
        Dim strainState(,) As Double
        Dim j As Integer
        ' iteration keeps its value after a step's loop ends, and the next step's bisection reads
        ' it: a value equal to maxIterations marks the previous step as failed. Before the first
        ' step it is 0.
        Dim iteration As Short, elementDofs As Short, gaussPoints As Short, converged As Short
        Dim stiffness() As Double
        Dim ratio As Double
        Dim initialStresses(,,) As Double
        Dim prescribedValues() As Double
        Dim extraDofs As Short, localNode As Short
        Dim linerResults(,) As Double, geoLoads(,) As Double, boltLoads(,) As Double
        Dim totalDisplacements() As Double
        Dim linerForces(,) As Double, linerEndForces(,) As Double
        Dim accumulatedDisplacements() As Double
        Dim geoForces(,) As Double, boltForces(,) As Double
        Dim diagonalPointers() As Integer
        Dim steering(,) As Integer
        Dim nodalDisplacements() As Double, baseLoads() As Double
        Dim stage As Short
        Dim i As Integer, equationCount As Integer, elem As Integer
        Dim stepIndex As Short
        Dim factorIncrement As Double
        Dim residual() As Double, internalForces() As Double, displacements() As Double, appliedLoads() As Double, factors() As Double
        Dim boltCount As Short
        Dim linerMoments(,) As Double
        Dim addCount As Integer

        ' Mode fixes the element family: modes 1 to 4 give 1, 3, 4 and 4 integration points and 6,
        ' 12, 8 and 16 freedoms per element, matching the counts chosen in ComputeElementStresses.
        ' stresses holds four components per element and point. A Mode outside 1 to 4 leaves these
        ' arrays unallocated and elementDofs at 0.
        Select Case SolverState.Mode
            Case 1
                gaussPoints = 1
                elementDofs = 6
                ReDim stresses(4, SolverState.ElementCount, gaussPoints)
                ReDim initialStresses(4, SolverState.ElementCount, gaussPoints)
                ReDim strainState(SolverState.ElementCount, gaussPoints)
            Case 2
                gaussPoints = 3
                elementDofs = 12
                ReDim stresses(4, SolverState.ElementCount, gaussPoints)
                ReDim initialStresses(4, SolverState.ElementCount, gaussPoints)
                ReDim strainState(SolverState.ElementCount, gaussPoints)
            Case 3
                gaussPoints = 4
                elementDofs = 8
                ReDim stresses(4, SolverState.ElementCount, gaussPoints)
                ReDim initialStresses(4, SolverState.ElementCount, gaussPoints)
                ReDim strainState(SolverState.ElementCount, gaussPoints)
            Case 4
                gaussPoints = 4
                elementDofs = 16
                ReDim stresses(4, SolverState.ElementCount, gaussPoints)
                ReDim initialStresses(4, SolverState.ElementCount, gaussPoints)
                ReDim strainState(SolverState.ElementCount, gaussPoints)
        End Select
        ReDim steering(SolverState.ElementCount, elementDofs)

        ' The displacement vectors are sized for two freedoms per node of the whole model,
        ' SolverState.NodeCount. equationCount is reset below from the stage's own node count plus
        ' extra liner equations, so these vectors and the equation vectors can differ in length.
        equationCount = 2 * SolverState.NodeCount
        ReDim nodalDisplacements(equationCount)
        FiniteElementMath.ZeroVector(nodalDisplacements, equationCount)
        ReDim totalDisplacements(equationCount)
        FiniteElementMath.ZeroVector(totalDisplacements, equationCount)
        ReDim accumulatedDisplacements(equationCount)
        FiniteElementMath.InitializeStresses(stresses, initialStresses, gaussPoints, SolverState.ElementCount)

        ' Per-element arrays are indexed from 1; index 0 of each dimension is left unused here and
        ' in the loops below.
        For i = 1 To UBound(strainState, 1)
            For j = 1 To UBound(strainState, 2)
                strainState(i, j) = 0
            Next j
        Next i

        ' linerResults keeps six columns per liner and is filled by AssembleStageElements after
        ' the step loop.
        ReDim linerResults(UBound(ModelData.LinerElements, 1), 6)
        For i = 1 To UBound(ModelData.LinerElements, 1)
            For j = 1 To 6
                linerResults(i, j) = 0
            Next j
        Next i

        ' Rows are sized for every bolt, but only bolts whose ModelType matches resource string
        ' 19487 are counted, and rows 1 to boltCount are cleared in their model order.
        ReDim boltLoads(UBound(ModelData.BoltElements, 1), 2)
        ReDim boltForces(UBound(ModelData.BoltElements, 1), 2)
        boltCount = 0
        For i = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(i).ModelType = ResourceStrings.GetString(19487) Then
                boltCount += 1
                For j = 1 To 2
                    boltLoads(boltCount, j) = 0
                    boltForces(boltCount, j) = 0
                Next j
            End If
        Next i

        ' Geosynthetic load and force rows are indexed by the member's model position, unlike the
        ' bolt rows, and geoForces is read that way in ComputeElementStresses.
        ReDim geoLoads(UBound(ModelData.GeosyntheticElements, 1), 2)
        ReDim geoForces(UBound(ModelData.GeosyntheticElements, 1), 2)
        For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
            For j = 1 To 2
                geoLoads(i, j) = 0
                geoForces(i, j) = 0
            Next j
        Next i

        ' linerEndForces and linerMoments go to AccumulateNodalResults in every iteration and to
        ' AssembleStageElements at the end, so they start each run cleared.
        ReDim linerEndForces(UBound(ModelData.LinerElements, 1), 2)
        ReDim linerMoments(UBound(ModelData.LinerElements, 1), 4)
        ReDim linerForces(UBound(ModelData.LinerElements, 1), 6)
        For i = 1 To UBound(ModelData.LinerElements, 1)
            linerEndForces(i, 1) = 0
            linerEndForces(i, 2) = 0
            linerMoments(i, 1) = 0
            linerMoments(i, 2) = 0
            linerMoments(i, 3) = 0
            linerMoments(i, 4) = 0
        Next i

        ' Both segment result grids are released here and reallocated below with one row more than
        ' there are segments and six columns per model stage.
        ModelData.ResultGrid4 = Nothing
        ModelData.ResultGrid12 = Nothing
        ' factors is indexed from 0: entry 0 holds the starting value and entries 1 to stepCount
        ' the factor of each step.
        ReDim factors(stepCount + 1)
        stage = ConfigState.StageStart

        ' Modes 1 and 2 build the segment list through ElementShapeFunctions and modes 3 and 4
        ' through BeamGeometry; the yield flags are then cleared on
        ' ElementShapeFunctions.Segments, which every later segment loop reads.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If

        For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
            ElementShapeFunctions.Segments(i).Yielded = False
        Next i

        ' Segment load arrays are allocated for the stage this run analyses, StageStart: the
        ' segment routines need them at every stage.
        If stage = ConfigState.StageStart Then
            ' Only columns 1 and 2 are cleared; segmentForces is later filled by
            ' BuildElementMatrices and read at column 1 by ComputeElementStresses.
            ReDim segmentLoads(UBound(ElementShapeFunctions.Segments, 1), 6)
            ReDim segmentForces(UBound(ElementShapeFunctions.Segments, 1), 6)
            For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                For j = 1 To 2
                    segmentLoads(i, j) = 0
                    segmentForces(i, j) = 0
                Next j
            Next i
        End If

        ReDim ModelData.ResultGrid12(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1))
        ReDim ModelData.ResultGrid4(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1))
        ' NodeNumbers is sized for the whole model and is read below through its LocalName field
        ' after NumberStageNodes has run.
        ReDim ModelData.NodeNumbers(SolverState.NodeCount)

        ' These calls keep this order: NumberStageNodes gives the stage's node and element counts,
        ' Codes and Sequence are sized from that count before ApplyFixedConstraints and
        ' NumberDegreesOfFreedom use them, and the count after numbering becomes
        ' SolverState.Total, which BuildElementDofArrays receives.
        SystemAssembler.NumberStageNodes(stage, nodeCount, elementCount)
        ReDim ConfigState.Codes(nodeCount)
        ReDim ConfigState.Sequence(nodeCount)
        equationCount = 2 * nodeCount
        SystemAssembler.ApplyFixedConstraints(nodeCount, SolverState.FixedNodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
        SystemAssembler.NumberDegreesOfFreedom(nodeCount, equationCount, ConfigState.Codes, ConfigState.Sequence)
        SolverState.Total = equationCount
        SystemAssembler.BuildElementDofArrays(SolverState.Total, ConfigState.Codes, ConfigState.Sequence)

        ' Each NodeLiners entry is counted once, at the first active liner (Stage not after this
        ' stage) that has its local node as an end. It adds 3 when its global node is beyond the
        ' node table or has LocalName 0, otherwise 1. Four such entries, two of each kind, give 3
        ' + 3 + 1 + 1 = 8 extra equations.
        extraDofs = 0
        For i = 1 To UBound(ModelData.NodeLiners, 1)
            localNode = ModelData.NodeLiners(i).LocalNode
            For j = 1 To UBound(ModelData.LinerElements, 1)
                If ModelData.LinerElements(j).Stage <= stage Then
                    If localNode = ModelData.LinerElements(j).LNodes(1) Or localNode = ModelData.LinerElements(j).LNodes(2) Then
                        ' OrElse matters: when GlobalNode exceeds the node table, the NodeNumbers
                        ' lookup is never evaluated.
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

        ' The liner equations follow the two per stage node, so the vectors below cover both,
        ' while the earlier displacement vectors keep the whole-model size.
        equationCount = equationCount + extraDofs
        ReDim residual(equationCount)
        ReDim baseLoads(equationCount)
        ReDim internalForces(equationCount)
        ReDim displacements(equationCount)
        ReDim appliedLoads(equationCount)

        ' Progress bar 2 tracks equilibrium iterations from 0 to maxIterations; bar 3, set below,
        ' tracks steps up to stepCount.
        Solver.FrmAnalysisEventManager.RaiseProgressBar2MaxChanged(maxIterations)
        Solver.FrmAnalysisEventManager.RaiseProgressBar2MinChanged(0)

        ' prescribedValues is allocated only when prescribed values exist; otherwise it stays
        ' Nothing and is passed as such to AccumulateNodalLoads in every step.
        If SolverState.PrescribedCount <> 0 Then
            ReDim prescribedValues(equationCount)
            FiniteElementMath.ZeroVector(prescribedValues, equationCount)
        End If

        ReDim diagonalPointers(equationCount)
        ' Stare is set to 3 before assembly and is passed to BuildGlobalSystem,
        ' CollectExcavationLoads and the final AverageNodalForces call.
        SolverState.Stare = 3
        FemKernels.BuildGlobalSystem(gaussPoints, SolverState.Stare, elementCount, equationCount, stiffness, diagonalPointers, residual, steering, ConfigState.Codes, ConfigState.Sequence, SolverState.SteadyState, stage, strainState)
        SystemAssembler.CollectExcavationLoads(stage, gaussPoints, SolverState.Stare, ConfigState.Codes, ConfigState.Sequence, stresses, residual)
        ' residual leaves the two calls above holding the stage's loads; copying it into baseLoads
        ' frees residual to serve as the iteration vector, while baseLoads supplies the same
        ' starting load to every step.
        FiniteElementMath.CopyVectorRange(residual, baseLoads, equationCount)
        ' Springs and prescribed-support penalties are added after baseLoads is copied and before
        ' factorisation; the rebuild path inside the iteration repeats them in the same order.
        FemKernels.AccumulateStageLoads(SolverState.SpringCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, stage)

        If SolverState.PrescribedCount <> 0 Then
            FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, prescribedValues, stage)
        End If

        ' After CholeskyFactor, stiffness holds the factor rather than the matrix; CholeskySolve
        ' reads it in every iteration, and with UpdateStiffness other than 1 no later call changes
        ' it.
        LinearAlgebraKernels.CholeskyFactor(stiffness, diagonalPointers, equationCount)
        ' factorIncrement separates successive fixed-increment factors: LoadIncrement 20 gives
        ' 0.05, so a run starting at 1.0 tries 1.0, 1.05, 1.10 and so on.
        factorIncrement = 1 / SolverState.LoadIncrement

        ' Without AdjustLoadFactor the first factor is InitFos; with it, factors(0) is 10 ×
        ' Height, which only the Height above 0.999 path uses as its starting factor.
        If Not SolverState.AdjustLoadFactor Then
            factors(0) = SolverState.InitFos
        Else
            factors(0) = SolverState.Height * 10
        End If

        Solver.FrmAnalysisEventManager.RaiseProgressBar3MaxChanged(stepCount)

        ' The bisection bracket starts at −factorStep to 0 with trialFactor 0, so the first trial
        ' is exactly factorStep (10 × Height) and the bracket becomes 0 to factorStep.
        If SolverState.AdjustLoadFactor Then
            factorStep = 10 * SolverState.Height
            lowerFactor = -factorStep
            upperFactor = 0
            trialFactor = 0
        End If

        ' AdjustLoadFactor with Height at most 0.999 runs the bisection. Height 0.01 gives factorStep 0.1
        ' and trials of 0.1, then 0.2. If 0.2 fails, the next trial is 0.15. If 0.15 converges,
        ' the next is 0.175. This goes on until the bracket is narrower than 0.01.
        For stepIndex = 1 To stepCount
            ' With Height above 0.999 the factor grows by the fixed increment from 10 × Height.
            ' upperFactor and lowerFactor keep their starting values, so the bracket exit below is
            ' never met and failed steps do not stop the loop; all stepCount steps run.
            If SolverState.AdjustLoadFactor Then
                If SolverState.Height > 0.999 Then
                    If stepIndex > 1 Then
                        factors(stepIndex) = factors(stepIndex - 1) + factorIncrement
                    Else
                        factors(stepIndex) = factors(stepIndex - 1)
                    End If
                    trialFactor = factors(stepIndex)
                ElseIf iteration <> maxIterations Then
                    If trialFactor - lowerFactor > 0.999 * factorStep Then
                        trialFactor = upperFactor + factorStep
                        lowerFactor = upperFactor
                        upperFactor = trialFactor
                    Else
                        lowerFactor = trialFactor
                        trialFactor = 0.5 * (lowerFactor + upperFactor)
                    End If
                ElseIf trialFactor - lowerFactor > 0.999 * factorStep Then
                    trialFactor = 0.5 * (lowerFactor + upperFactor)
                Else
                    upperFactor = trialFactor
                    trialFactor = 0.5 * (lowerFactor + upperFactor)
                End If
                ' Whichever branch ran, the chosen trial becomes this step's factor and is what
                ' ComputeElementStresses receives as reductionFactor.
                factors(stepIndex) = trialFactor
            ElseIf stepIndex > 1 Then
                factors(stepIndex) = factors(stepIndex - 1) + factorIncrement
            Else
                factors(stepIndex) = factors(stepIndex - 1)
            End If

            ' Label 3 shows the step number and its factor rounded to five decimals, joined by
            ' resource strings 19498 and 20188.
            Solver.FrmAnalysisEventManager.RaiseProgressBar3ValChanged(stepIndex)
            Solver.FrmAnalysisEventManager.RaiseLabel3TextChanged(ResourceStrings.GetString(19498) & CStr(stepIndex) & ResourceStrings.GetString(20188) & CStr(Math.Round(factors(stepIndex), 5)))

            ' Each step restarts: iteration vectors and both displacement accumulators are
            ' cleared, member yield flags reset and stresses initialised again below. Only a
            ' stiffness rebuilt in the previous step, when UpdateStiffness is 1, carries over from
            ' one factor to the next.
            FiniteElementMath.ZeroVector(residual, equationCount)
            FiniteElementMath.ZeroVector(displacements, equationCount)
            FiniteElementMath.ZeroVector(appliedLoads, equationCount)
            ' These two are cleared only up to 2 × NodeCount, the size they were given.
            FiniteElementMath.ZeroVector(accumulatedDisplacements, 2 * SolverState.NodeCount)
            FiniteElementMath.ZeroVector(nodalDisplacements, 2 * SolverState.NodeCount)

            For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
                ModelData.GeosyntheticElements(i).Yielded = False
            Next i
            For i = 1 To UBound(ModelData.BoltElements, 1)
                ModelData.BoltElements(i).Yielded = False
            Next i
            For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                ElementShapeFunctions.Segments(i).Yielded = False
            Next i

            ' appliedLoads and displacements receive the same sequence of calls (base load, nodal
            ' loads, optional seismic forces, distributed loads), so displacements starts each
            ' step as a copy of the external load that the first iteration solves against.
            ElementSolver.ScaleVectorElements(appliedLoads, baseLoads, equationCount, 1)
            ElementSolver.ScaleVectorElements(displacements, baseLoads, equationCount, 1)
            ElementSolver.AccumulateNodalLoads(SolverState.LoadCount, SolverState.PrescribedCount, ConfigState.Codes, ConfigState.Sequence, appliedLoads, prescribedValues, 1, stage)
            ElementSolver.AccumulateNodalLoads(SolverState.LoadCount, SolverState.PrescribedCount, ConfigState.Codes, ConfigState.Sequence, displacements, prescribedValues, 1, stage)

            ' And evaluates both sides, so SeismicStages(stage) is read even when
            ' SeismicForceEvaluation is not 2 and must exist for the analysed stage. Seismic
            ' forces are added only when the setting is 2 and the stage's Action matches resource
            ' string 20210.
            If ConfigState.SeismicForceEvaluation = 2 And ModelData.SeismicStages(stage).Action = ResourceStrings.GetString(20210) Then
                ElementSolver.AccumulateElementForces(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, ConfigState.Codes, ConfigState.Sequence, displacements, 1)
                ElementSolver.AccumulateElementForces(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, ConfigState.Codes, ConfigState.Sequence, appliedLoads, 1)
            End If

            ElementSolver.AssembleTriangleLoads(SolverState.DistributedLoadCount, ConfigState.Codes, ConfigState.Sequence, appliedLoads, stage, 1)
            ElementSolver.AssembleTriangleLoads(SolverState.DistributedLoadCount, ConfigState.Codes, ConfigState.Sequence, displacements, stage, 1)

            ' iteration restarts at 0 each step; when maxIterations is 2 or more the loop runs at
            ' least two iterations, since convergence is tested only from the second.
            iteration = 0
            ' InitializeStresses gets the same arguments as before the loop, so every step
            ' restarts from the same stress state.
            FiniteElementMath.InitializeStresses(stresses, initialStresses, gaussPoints, SolverState.ElementCount)

            Do
                iteration += 1
                Solver.FrmAnalysisEventManager.RaiseProgressBar2ValChanged(iteration)
                ' The label shows the ratio from the previous iteration: on a step's first
                ' iteration that is the last ratio of the step before, or 0 before the first step.
                Solver.FrmAnalysisEventManager.RaiseLabel2TextChanged(ResourceStrings.GetString(20202) & CStr(iteration) & ResourceStrings.GetString(20118) & CStr(Math.Round(ratio, 7)))

                ' On the first iteration displacements still holds the step's load and residual is
                ' zero, so the solve gives the response to the full load; from the second on,
                ' displacements is cleared and only the previous residual is solved for. Either
                ' way displacements ends as this iteration's increment.
                If iteration <> 1 Then
                    FiniteElementMath.ZeroVector(displacements, equationCount)
                End If
                FiniteElementMath.AddVectorsChecked(displacements, residual, displacements, equationCount)
                LinearAlgebraKernels.CholeskySolve(stiffness, displacements, diagonalPointers, equationCount)
                ' residual and internalForces are rebuilt from zero each iteration;
                ' ComputeElementStresses adds the internal forces and the residual is formed after
                ' it.
                FiniteElementMath.ZeroVector(residual, equationCount)
                FiniteElementMath.ZeroVector(internalForces, equationCount)

                ' With UpdateStiffness = 1 the matrix is rebuilt during the stress pass below and then
                ' refactored. With any other value, the factor computed before the step loop is
                ' reused for every iteration.
                If ConfigState.UpdateStiffness = 1 Then
                    FiniteElementMath.ZeroVector(stiffness, UBound(stiffness, 1))
                End If

                ' Pass is 2 for every iteration call below and is set to 1 only for the final
                ' calls after the step loop, where the force arrays are passed as Nothing.
                SolverState.Pass = 2
                ElementSolver.AccumulateNodalResults(nodalDisplacements, displacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage, linerEndForces, linerMoments)

                ' accumulatedDisplacements was sized by 2*NodeCount and displacements by the
                ' equation count. The count is cut to the smaller upper bound so that neither
                ' array is read past its end.
                addCount = 2 * SolverState.NodeCount
                If accumulatedDisplacements.Count() - 1 < addCount Then
                    addCount = accumulatedDisplacements.Count() - 1
                End If
                ' With 100 model nodes addCount starts at 200; a displacements upper bound of 180
                ' cuts it to 180.
                If displacements.Count() - 1 < addCount Then
                    addCount = displacements.Count() - 1
                End If
                FiniteElementMath.AddVectorsChecked(accumulatedDisplacements, displacements, accumulatedDisplacements, addCount)

                ' Order matters: the displacement totals are brought up to date first, then
                ' BuildElementMatrices, ComputeElementShapes and AssembleYieldedElements fill
                ' segmentForces, boltForces and geoForces, which ComputeElementStresses reads
                ' straight after to decide which members have yielded.
                ElementSolver.ConvergenceControl(totalDisplacements, linerForces, accumulatedDisplacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
                ElementShapeFunctions.BuildElementMatrices(stage, totalDisplacements, segmentLoads, SolverState.Pass, segmentForces)
                ElementShapeFunctions.ComputeElementShapes(stage, totalDisplacements, boltLoads, SolverState.Pass, boltForces)
                ElementShapeFunctions.AssembleYieldedElements(UBound(ModelData.GeosyntheticElements, 1), stage, accumulatedDisplacements, geoLoads, geoForces)

                ' The step's factor goes in as reductionFactor and divides cohesion, friction or
                ' both according to PHI_C_REDUCTION; internalForces and, with UpdateStiffness 1,
                ' stiffness come back filled.
                ComputeElementStresses(stage, stiffness, diagonalPointers, displacements, elementCount, steering, stresses, converged, iteration, maxIterations, internalForces, factors(stepIndex), strainState, segmentForces, boltForces, geoForces)

                ' Springs and supports go only into a rebuilt matrix (UpdateStiffness = 1); otherwise stiffness
                ' already holds the factor.
                If ConfigState.UpdateStiffness = 1 Then FemKernels.AccumulateStageLoads(SolverState.SpringCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, stage)

                If SolverState.PrescribedCount <> 0 And ConfigState.UpdateStiffness = 1 Then
                    FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, diagonalPointers, stiffness, ConfigState.Codes, ConfigState.Sequence, prescribedValues, stage)
                End If

                ' Refactorising last, after element, member, spring and support terms, means the
                ' next solve (including the first iteration of the next step) uses the tangent
                ' built from this iteration's stresses.
                If ConfigState.UpdateStiffness = 1 Then
                    LinearAlgebraKernels.CholeskyFactor(stiffness, diagonalPointers, equationCount)
                End If

                ' The residual is external minus internal force at each equation some element's
                ' steering reaches; equations no element reaches keep the zero set above and add
                ' nothing to the norm.
                For elem = 1 To elementCount
                    For i = 1 To elementDofs
                        If steering(elem, i) <> 0 Then
                            residual(steering(elem, i)) = appliedLoads(steering(elem, i)) - internalForces(steering(elem, i))
                        End If
                    Next i
                Next elem

                ' converged is forced to 0 on the first iteration so that a 1 left from the
                ' previous step cannot end the loop after one iteration.
                If iteration = 1 Then
                    converged = 0
                End If

                ' ratio is the residual norm over the applied-load norm. If the load norm is zero
                ' the quotient is not a finite number, the tolerance test never passes and the
                ' step runs to maxIterations.
                ratio = PlasticAnalysis.ComputeVectorNorm(residual, equationCount) / PlasticAnalysis.ComputeVectorNorm(appliedLoads, equationCount)

                ' tolerance is a Single compared with the Double ratio. With tolerance 0.001, a
                ' residual norm of 0.5 against a load norm of 1000 gives 0.0005 and ends the step.
                If iteration <> 1 And ratio < tolerance Then
                    converged = 1
                End If
            Loop While converged = 0 And iteration <> maxIterations

            ' A step that stops with iteration equal to maxIterations counts as failed here and in
            ' the next step's bisection, even if its ratio reached the tolerance on that last
            ' iteration.
            ElementSolver.FindMaxAbs(nodalDisplacements, 2 * SolverState.NodeCount, maxDisplacement)

            ' Resized to stepIndex rows; rows are stored one after another, so an in-order copy
            ' keeps the earlier rows.
            Dim oldGrid(,) As Object = ModelData.ResultGrid18
            ReDim ModelData.ResultGrid18(stepIndex, UBound(oldGrid, 2))
            Array.Copy(oldGrid, ModelData.ResultGrid18, Math.Min(oldGrid.Length, ModelData.ResultGrid18.Length))
            ' Row stepIndex holds the factor rounded to 4 decimals in column 0, the iteration
            ' count in column 1 and the peak displacement rounded to 6 decimals in column 2;
            ' column 3 gets resource string 20109 for a converged step and 20146 otherwise.
            ModelData.ResultGrid18(stepIndex, 0) = Math.Round(factors(stepIndex), 4)
            ModelData.ResultGrid18(stepIndex, 2) = Math.Round(maxDisplacement, 6)
            ModelData.ResultGrid18(stepIndex, 1) = iteration

            If iteration < maxIterations Then
                ModelData.ResultGrid18(stepIndex, 3) = ResourceStrings.GetString(20109)
            Else
                ModelData.ResultGrid18(stepIndex, 3) = ResourceStrings.GetString(20146)
                ' Without AdjustLoadFactor the first failed step ends the run, so the last row
                ' holds the failing factor.
                If Not SolverState.AdjustLoadFactor Then
                    Exit For
                End If
            End If

            ' With Height 0.01 the bracket widths run 0.1, 0.05, 0.025, 0.0125 and 0.00625, so the
            ' run ends after the step that narrows it to 0.00625.
            If SolverState.AdjustLoadFactor AndAlso upperFactor - lowerFactor < SolverState.Height Then
                Exit For
            End If
        Next stepIndex

        ' The final calls work on whatever the last step left, converged or not: displacements are
        ' totalled again, the connectivity table built, member results computed with Pass 1, and
        ' element stresses written out and averaged at nodes.
        ElementSolver.ConvergenceControl(totalDisplacements, linerForces, accumulatedDisplacements, SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, stage)
        ElementSolver.BuildConnectivityTable(SolverState.NodeCount, ConfigState.Codes, ConfigState.Sequence, nodalDisplacements, stage)
        SolverState.Pass = 1
        ElementShapeFunctions.BuildElementMatrices(stage, totalDisplacements, segmentLoads, SolverState.Pass, Nothing)
        ElementShapeFunctions.ComputeElementShapes(stage, totalDisplacements, boltLoads, SolverState.Pass, Nothing)
        ElementShapeFunctions.AssembleStageElements(UBound(ModelData.LinerElements, 1), nodalDisplacements, stage, linerEndForces, linerMoments, accumulatedDisplacements, linerResults)
        ElementShapeFunctions.AssembleBarStage(UBound(ModelData.GeosyntheticElements, 1), nodalDisplacements, stage, accumulatedDisplacements, geoLoads)
        ' WriteElementResults receives both the updated stresses and initialStresses for the
        ' stage.
        ElementSolver.WriteElementResults(SolverState.Mode, elementCount, gaussPoints, stresses, initialStresses, stage)
        NodalAverages.AverageNodalForces(SolverState.Stare, SolverState.ElementCount, stage, 0)
    End Sub

    ''' <summary>
    ''' Updates stresses at every integration point from the latest displacement increment and
    ''' accumulates internal forces. It removes the forces of members that yield and, with UpdateStiffness = 1,
    ''' reassembles the tangent stiffness including unyielded bolts, geosynthetics and active
    ''' liners.
    ''' </summary>
    Public Sub ComputeElementStresses(ByRef stage As Short, ByRef stiffness() As Double, ByRef diagonalPointers() As Integer, ByRef displacements() As Double, ByRef elementCount As Integer, ByRef steering(,) As Integer, ByRef stresses(,,) As Double, ByRef converged As Short, ByRef iteration As Short, ByRef maxIterations As Short, ByRef internalForces() As Double, ByRef reductionFactor As Double, ByRef strainState(,) As Double, ByRef segmentForces(,) As Double, ByRef boltForces(,) As Double, ByRef geoForces(,) As Double)
        Dim segmentStiffness(,) As Double, boltStiffness(,) As Double
        Dim boltDofs As Short
        ' yieldValue is the yield function at the current stress; meanStress, deviatoricStress and
        ' lodeAngle are the invariants from ComputeStressInvariants that the yield routines read.
        Dim yieldValue As Double, lodeAngle As Double, c1 As Double, c2 As Double, c3 As Double, meanStress As Double, deviatoricStress As Double
        Dim elementStiffness(,) As Double
        Dim weights() As Double
        Dim determinant As Double
        Dim dof As Short, dofCount As Short, pointCount As Short, nodeCount As Short
        Dim samplePoints(,) As Double
        Dim criterion As String
        Dim segmentDofs As Short
        Dim angle As Double
        Dim linerStiffness(,) As Double, rodStiffness(,) As Double
        Dim boltIndex As Short
        Dim nodalForces(,) As Double, endForces(,) As Double
        Dim plasticMultiplier As Double, denominator As Double, lambdaStep As Double, volumeFactor As Double, yieldTolerance As Double
        Dim elementForces() As Double
        ' The flow and derivative arrays are fixed 4 × 4 or 4-element arrays indexed 1 to 4 and
        ' are reused at every point.
        Dim flowMatrix(4, 4) As Double
        Dim flowVector(4) As Double
        Dim firstDerivative(4, 4) As Double
        Dim secondDerivative(4, 4) As Double
        Dim thirdDerivative(4, 4) As Double
        Dim col As Short, row As Short, returnIterations As Short
        Dim deviator() As Double, dVector() As Double
        Dim outerProduct(,) As Double
        Dim elementDisplacements() As Double
        Dim localDerivatives(,) As Double, globalDerivatives(,) As Double, forceRow(,) As Double
        Dim elasticity(4, 4) As Double
        Dim strain(4) As Double
        Dim stressIncrement(4) As Double
        Dim stress() As Double
        Dim stressRow(,) As Double
        Dim piValue As Double, tanFriction As Double, frictionAngle As Double, cohesion As Double
        Dim coordinates(,) As Double
        Dim shapeValues() As Double
        Dim jacobian(2, 2) As Double
        Dim inverseJacobian(2, 2) As Double
        ' A stored stress within 1e-6 below the surface already gets the plastic tangent in the
        ' second criterion's pre-check; the return itself starts only at yieldValue 0 or above.
        yieldTolerance = -0.000001
        Dim idx As Integer, el As Integer
        Dim components As Short = 4
        Dim dimensions As Short = 2
        ReDim deviator(components)
        ReDim dVector(components)
        ReDim outerProduct(components, components)
        Dim bMatrix(,) As Double, bTransposed(,) As Double, dbMatrix(,) As Double, elementMatrix(,) As Double
        Dim geoIndex As Short, boltCounter As Short, linerIndex As Short

        ' Node and freedom counts match RunSolverIterations: 3/6, 6/12, 4/8 and 8/16 for modes 1
        ' to 4, two freedoms per node.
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

        ' nodalForces starts with one row per element freedom for the segment forces; the bolt
        ' section resizes it only after the element loop is finished, so segment code sees the
        ' element size.
        ReDim nodalForces(dofCount, 1)
        ReDim endForces(4, 1)
        ReDim shapeValues(nodeCount)
        ReDim coordinates(nodeCount, 2)
        ReDim elementDisplacements(dofCount)
        ReDim localDerivatives(2, nodeCount)
        ReDim globalDerivatives(2, nodeCount)
        ReDim forceRow(1, dofCount)
        ReDim elementForces(dofCount)
        ReDim bMatrix(components, dofCount)
        ReDim bTransposed(dofCount, components)
        ReDim dbMatrix(components, dofCount)
        ReDim elementMatrix(dofCount, dofCount)

        ' Modes 1 and 2 take 1 and 3 points from SetTriangleQuadrature, modes 3 and 4 take 4
        ' points from FillIntegrationPointData. The bolt matrix is twice the element size in each
        ' mode, matching the sizes used when bolts are assembled.
        Select Case SolverState.Mode
            Case 1
                pointCount = 1
                ReDim samplePoints(pointCount, 2)
                ReDim weights(pointCount)
                FiniteElementMath.SetTriangleQuadrature(samplePoints, weights, pointCount)
                ReDim elementStiffness(6, 6)
                ReDim segmentStiffness(6, 6)
                ReDim boltStiffness(12, 12)
            Case 2
                pointCount = 3
                ReDim samplePoints(pointCount, 2)
                ReDim weights(pointCount)
                FiniteElementMath.SetTriangleQuadrature(samplePoints, weights, pointCount)
                ReDim elementStiffness(12, 12)
                ReDim segmentStiffness(12, 12)
                ReDim boltStiffness(24, 24)
            Case 3
                pointCount = 4
                ReDim samplePoints(pointCount, 2)
                ReDim weights(pointCount)
                FiniteElementMath2.FillIntegrationPointData(samplePoints, weights, pointCount)
                ReDim elementStiffness(8, 8)
                ReDim segmentStiffness(8, 8)
                ReDim boltStiffness(16, 16)
            Case 4
                pointCount = 4
                ReDim samplePoints(pointCount, 2)
                ReDim weights(pointCount)
                FiniteElementMath2.FillIntegrationPointData(samplePoints, weights, pointCount)
                ReDim elementStiffness(16, 16)
                ReDim segmentStiffness(16, 16)
                ReDim boltStiffness(32, 32)
        End Select

        ' stressRow is a 1 × 4 row copy of the updated stress so MultiplyMatrices can form
        ' stress-transpose times B.
        ReDim stress(4)
        ReDim stressRow(1, 4)

        ' Each element is handled on its own: strengths reduced, increment gathered, then at every
        ' point strain, stress update, tangent contribution and internal force, followed by
        ' segment yield checks and assembly.
        For el = 1 To elementCount
            FiniteElementMath.ZeroVector(elementForces, dofCount)
            piValue = 3.1415926
            ' Row 7 of SolverState.Matrix for the element's material is taken in degrees and
            ' turned into its tangent, and that tangent is what the factor divides; row 6 is
            ' divided directly.
            tanFriction = Math.Tan(SolverState.Matrix(7, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType) * piValue / 180)

            ' PHI_C_REDUCTION 1 reduces both strengths, 2 only cohesion, 3 only friction, and any other
            ' value neither. With 30 degrees and a factor of 1.5, tan 30 = 0.577 becomes 0.385,
            ' which gives about 21.05 degrees. A cohesion of 15 becomes 10.
            If ConfigState.PHI_C_REDUCTION = 1 Or ConfigState.PHI_C_REDUCTION = 3 Then
                frictionAngle = Math.Atan(tanFriction / reductionFactor) * 180 / piValue
            Else
                frictionAngle = Math.Atan(tanFriction) * 180 / piValue
            End If

            If ConfigState.PHI_C_REDUCTION = 1 Or ConfigState.PHI_C_REDUCTION = 2 Then
                cohesion = SolverState.Matrix(6, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType) / reductionFactor
            Else
                cohesion = SolverState.Matrix(6, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType)
            End If

            ' A zero in steering marks a restrained freedom, which contributes zero; the others
            ' are read from this iteration's increment, not from the total displacement.
            For idx = 1 To dofCount
                If steering(el, idx) = 0 Then
                    elementDisplacements(idx) = 0
                Else
                    elementDisplacements(idx) = displacements(steering(el, idx))
                End If
            Next idx

            For idx = 1 To nodeCount
                coordinates(idx, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(el).GlobalName).Nodes(idx)).XCoordinate
                coordinates(idx, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(el).GlobalName).Nodes(idx)).YCoordinate
            Next idx

            ' elementStiffness collects the tangent over all points of the element and is cleared
            ' once per element.
            FiniteElementMath.ZeroMatrixBlock(elementStiffness, dofCount, dofCount)

            ' Each point calls the shape routine for the element's mode, which fills the local
            ' derivatives and shape values at sample point idx.
            For idx = 1 To pointCount
                Select Case SolverState.Mode
                    Case 1
                        FiniteElementMath.FillLinearShapeFunctions(localDerivatives, shapeValues, samplePoints, idx)
                    Case 2
                        FiniteElementMath.FillQuadraticShapeFunctions(localDerivatives, shapeValues, samplePoints, idx)
                    Case 3
                        FiniteElementMath2.ComputeElementJacobian(localDerivatives, shapeValues, samplePoints, idx)
                    Case 4
                        FiniteElementMath.FillCubicShapeFunctions(localDerivatives, shapeValues, samplePoints, idx)
                End Select

                ' Jacobian is local derivatives times node coordinates; its determinant from
                ' InvertTwoByTwo is reused for volumeFactor. The global derivatives fill bMatrix,
                ' and strain is bMatrix times the element increment, so it is a strain increment.
                FiniteElementMath.MultiplyMatrices(localDerivatives, coordinates, jacobian, dimensions, nodeCount, dimensions)
                FiniteElementMath.InvertTwoByTwo(jacobian, inverseJacobian, determinant)
                FiniteElementMath.MultiplyMatrices(inverseJacobian, localDerivatives, globalDerivatives, dimensions, dimensions, nodeCount)
                FiniteElementMath.ZeroMatrixBlock(bMatrix, components, dofCount)
                FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                FiniteElementMath.CopyTransposedMatrix(bTransposed, bMatrix, components, dofCount)
                FemKernels.MultiplyMatrixVector(bMatrix, elementDisplacements, components, dofCount, strain)
                ' elasticity is refilled from rows 1 and 2 at every point because the plastic
                ' branches replace it with a tangent that must not carry over to the next point.
                FiniteElementMath.FillSolidElasticityMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType))
                ' SolverState.Label is left holding the criterion of the last point processed.
                ' criterion selects one of three updates: resource string 20464, resource string
                ' 20456, or elastic for anything else.
                SolverState.Label = ModelData.StrengthMaterials(ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType).FailureCriteria
                criterion = SolverState.Label

                ' The first criterion adds an elastic predictor to the stored stress and tests
                ' yieldValue = deviatoricStress − √3 × row 5. With row 5 at 100 the limit is about
                ' 173.2, so a deviatoric value of 180 gives yieldValue about 6.8 and one
                ' correction.
                If criterion = ResourceStrings.GetString(20464) Then
                    FemKernels.MultiplyMatrixVector(elasticity, strain, components, components, stressIncrement)
                    ' Stored stresses are indexed by the element's global name, not by its
                    ' stage-local number el.
                    stress(1) = stressIncrement(1) + stresses(1, ModelData.LocalElements(el).GlobalName, idx)
                    stress(2) = stressIncrement(2) + stresses(2, ModelData.LocalElements(el).GlobalName, idx)
                    stress(3) = stressIncrement(3) + stresses(3, ModelData.LocalElements(el).GlobalName, idx)
                    stress(4) = stressIncrement(4) + stresses(4, ModelData.LocalElements(el).GlobalName, idx)
                    ElementSolver.ComputeStressInvariants(stress, meanStress, deviatoricStress, lodeAngle)
                    yieldValue = deviatoricStress - Math.Sqrt(3) * SolverState.Matrix(5, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType)

                    ' A single correction: multiplier = yieldValue / (deviator · D·deviator), and
                    ' the stress moves back along D·deviator by that amount;
                    ' BuildOuterProductMatrix and ApplyDampedUpdate then turn elasticity into the
                    ' tangent.
                    If yieldValue >= 0 Then
                        PlasticAnalysis.ComputeDeviatoricStress(stress, deviatoricStress, deviator)
                        FemKernels.MultiplyMatrixVector(elasticity, deviator, components, components, dVector)
                        denominator = deviator(1) * dVector(1) + deviator(2) * dVector(2) + deviator(3) * dVector(3) + deviator(4) * dVector(4)
                        plasticMultiplier = yieldValue / denominator
                        stress(1) = stress(1) - dVector(1) * plasticMultiplier
                        stress(2) = stress(2) - dVector(2) * plasticMultiplier
                        stress(3) = stress(3) - dVector(3) * plasticMultiplier
                        stress(4) = stress(4) - dVector(4) * plasticMultiplier
                        PlasticAnalysis.BuildOuterProductMatrix(deviator, elasticity, outerProduct)
                        PlasticAnalysis.ApplyDampedUpdate(elasticity, outerProduct, denominator, yieldValue, deviatoricStress)
                    End If
                ElseIf criterion = ResourceStrings.GetString(20456) Then
                    ' The second criterion first checks the stored stress against the reduced
                    ' strengths. At or within 1e-6 of the surface, elasticity goes to
                    ' SubtractScaledMatrix with the plastic term, and the predictor below uses
                    ' elasticity as it leaves that call.
                    stress(1) = stresses(1, ModelData.LocalElements(el).GlobalName, idx)
                    stress(2) = stresses(2, ModelData.LocalElements(el).GlobalName, idx)
                    stress(3) = stresses(3, ModelData.LocalElements(el).GlobalName, idx)
                    stress(4) = stresses(4, ModelData.LocalElements(el).GlobalName, idx)
                    ElementSolver.ComputeStressInvariants(stress, meanStress, deviatoricStress, lodeAngle)
                    ElementSolver.ComputeYieldFunction(frictionAngle, cohesion, meanStress, deviatoricStress, lodeAngle, yieldValue)

                    If yieldValue >= yieldTolerance Then
                        ElementSolver.ComputeLodeDerivatives(frictionAngle, deviatoricStress, lodeAngle, c1, c2, c3)
                        ElementSolver.BuildInvariantMatrices(stress, firstDerivative, secondDerivative, thirdDerivative)
                        ' The flow matrix weights the three invariant-derivative matrices by c1,
                        ' c2 and c3 from ComputeLodeDerivatives; times the stress it gives
                        ' flowVector, and D times that gives dVector. The same block recurs in the
                        ' return loop and after it.
                        For row = 1 To components
                            For col = 1 To components
                                flowMatrix(row, col) = firstDerivative(row, col) * c1 + secondDerivative(row, col) * c2 + thirdDerivative(row, col) * c3
                            Next col
                        Next row
                        FemKernels.MultiplyMatrixVector(flowMatrix, stress, components, components, flowVector)
                        FemKernels.MultiplyMatrixVector(elasticity, flowVector, components, components, dVector)
                        denominator = flowVector(1) * dVector(1) + flowVector(2) * dVector(2) + flowVector(3) * dVector(3) + flowVector(4) * dVector(4)
                        PlasticAnalysis.BuildOuterProductMatrix(flowVector, elasticity, outerProduct)
                        PlasticAnalysis.SubtractScaledMatrix(elasticity, outerProduct, denominator)
                    End If

                    FemKernels.MultiplyMatrixVector(elasticity, strain, components, components, stressIncrement)
                    stress(1) = stressIncrement(1) + stresses(1, ModelData.LocalElements(el).GlobalName, idx)
                    stress(2) = stressIncrement(2) + stresses(2, ModelData.LocalElements(el).GlobalName, idx)
                    stress(3) = stressIncrement(3) + stresses(3, ModelData.LocalElements(el).GlobalName, idx)
                    stress(4) = stressIncrement(4) + stresses(4, ModelData.LocalElements(el).GlobalName, idx)
                    ElementSolver.ComputeStressInvariants(stress, meanStress, deviatoricStress, lodeAngle)
                    ' elasticity is reset to elastic values before the return, so the correction
                    ' and the final tangent do not depend on what the pre-check did to it.
                    FiniteElementMath.FillSolidElasticityMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType))
                    ElementSolver.ComputeYieldFunction(frictionAngle, cohesion, meanStress, deviatoricStress, lodeAngle, yieldValue)

                    ' Each pass recomputes the flow direction at the current stress, takes
                    ' lambdaStep = yieldValue / (flowVector · dVector) and moves the stress back
                    ' by dVector × lambdaStep. It stops below YieldSurfaceReturnErrorTolerance or
                    ' after MaxPlasticIterations + 1 passes; with MaxPlasticIterations 10 that is
                    ' at most 11.
                    If yieldValue >= 0 Then
                        lambdaStep = 0
                        returnIterations = 0
                        Do
                            returnIterations += 1
                            ElementSolver.ComputeLodeDerivatives(frictionAngle, deviatoricStress, lodeAngle, c1, c2, c3)
                            ElementSolver.BuildInvariantMatrices(stress, firstDerivative, secondDerivative, thirdDerivative)
                            For row = 1 To components
                                For col = 1 To components
                                    flowMatrix(row, col) = firstDerivative(row, col) * c1 + secondDerivative(row, col) * c2 + thirdDerivative(row, col) * c3
                                Next col
                            Next row
                            FemKernels.MultiplyMatrixVector(flowMatrix, stress, components, components, flowVector)
                            FemKernels.MultiplyMatrixVector(elasticity, flowVector, components, components, dVector)
                            denominator = flowVector(1) * dVector(1) + flowVector(2) * dVector(2) + flowVector(3) * dVector(3) + flowVector(4) * dVector(4)
                            lambdaStep = yieldValue / denominator
                            stress(1) = stress(1) - dVector(1) * lambdaStep
                            stress(2) = stress(2) - dVector(2) * lambdaStep
                            stress(3) = stress(3) - dVector(3) * lambdaStep
                            stress(4) = stress(4) - dVector(4) * lambdaStep
                            ElementSolver.ComputeStressInvariants(stress, meanStress, deviatoricStress, lodeAngle)
                            ElementSolver.ComputeYieldFunction(frictionAngle, cohesion, meanStress, deviatoricStress, lodeAngle, yieldValue)
                        Loop Until yieldValue < SolverState.YieldSurfaceReturnErrorTolerance Or returnIterations > SolverState.MaxPlasticIterations

                        ' The tangent matrix is formed at the returned stress and is the one
                        ' assembled below when UpdateStiffness = 1.
                        ElementSolver.ComputeLodeDerivatives(frictionAngle, deviatoricStress, lodeAngle, c1, c2, c3)
                        ElementSolver.BuildInvariantMatrices(stress, firstDerivative, secondDerivative, thirdDerivative)
                        For row = 1 To components
                            For col = 1 To components
                                flowMatrix(row, col) = firstDerivative(row, col) * c1 + secondDerivative(row, col) * c2 + thirdDerivative(row, col) * c3
                            Next col
                        Next row
                        FemKernels.MultiplyMatrixVector(flowMatrix, stress, components, components, flowVector)
                        FemKernels.MultiplyMatrixVector(elasticity, flowVector, components, components, dVector)
                        denominator = flowVector(1) * dVector(1) + flowVector(2) * dVector(2) + flowVector(3) * dVector(3) + flowVector(4) * dVector(4)
                        PlasticAnalysis.BuildOuterProductMatrix(flowVector, elasticity, outerProduct)
                        PlasticAnalysis.SubtractScaledMatrix(elasticity, outerProduct, denominator)
                    End If
                Else
                    ' A material matching neither criterion stays elastic.
                    FemKernels.MultiplyMatrixVector(elasticity, strain, components, components, stressIncrement)
                    stress(1) = stressIncrement(1) + stresses(1, ModelData.LocalElements(el).GlobalName, idx)
                    stress(2) = stressIncrement(2) + stresses(2, ModelData.LocalElements(el).GlobalName, idx)
                    stress(3) = stressIncrement(3) + stresses(3, ModelData.LocalElements(el).GlobalName, idx)
                    stress(4) = stressIncrement(4) + stresses(4, ModelData.LocalElements(el).GlobalName, idx)
                End If

                ' The weight is scaled by the Jacobian determinant and row 3 of the material, and
                ' modes 1 and 2 also halve it. With determinant 2, weight 1 and row 3 equal to 1,
                ' mode 1 gives 1.0 and mode 3 gives 2.0.
                If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
                    volumeFactor = 0.5 * determinant * weights(idx) * SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType)
                Else
                    volumeFactor = determinant * weights(idx) * SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(el).GlobalName).MaterialType)
                End If

                ' The contribution B-transpose D B uses elasticity as left by the branch above,
                ' elastic or plastic tangent; it is scaled and added only when the stiffness is
                ' being rebuilt.
                FiniteElementMath.MultiplyMatrices(elasticity, bMatrix, dbMatrix, components, components, dofCount)
                FiniteElementMath.CopyTransposedMatrix(bTransposed, bMatrix, components, dofCount)
                FiniteElementMath.MultiplyMatrices(bTransposed, dbMatrix, elementMatrix, dofCount, components, dofCount)

                If ConfigState.UpdateStiffness = 1 Then
                    FiniteElementMath.ScaleMatrix(elementMatrix, volumeFactor, dofCount, dofCount)
                    FiniteElementMath.AddMatrices(elementStiffness, elementMatrix, dofCount, dofCount)
                End If

                ' The updated stress replaces the stored one, so the next iteration's increment
                ' adds to it; RunSolverIterations re-initialises these values at each step.
                stresses(1, ModelData.LocalElements(el).GlobalName, idx) = stress(1)
                stresses(2, ModelData.LocalElements(el).GlobalName, idx) = stress(2)
                stresses(3, ModelData.LocalElements(el).GlobalName, idx) = stress(3)
                stresses(4, ModelData.LocalElements(el).GlobalName, idx) = stress(4)

                ' The point's internal force is stress-transpose times B times volumeFactor,
                ' summed over points into elementForces and scattered through steering below.
                For dof = 1 To components
                    stressRow(1, dof) = stress(dof)
                Next dof

                FiniteElementMath.MultiplyMatrices(stressRow, bMatrix, forceRow, 1, components, dofCount)

                For dof = 1 To dofCount
                    elementForces(dof) = elementForces(dof) + forceRow(1, dof) * volumeFactor
                Next dof
            Next idx

            ' The element's tangent is assembled once, when all its points are summed.
            If ConfigState.UpdateStiffness = 1 Then FemKernels.MatrixBuilder(stiffness, elementStiffness, steering, diagonalPointers, dofCount, el)

            For idx = 1 To dofCount
                If steering(el, idx) <> 0 Then
                    internalForces(steering(el, idx)) = internalForces(steering(el, idx)) + elementForces(idx)
                End If
            Next idx

            ' Every segment is scanned for every element; only active ones whose Behaviour matches
            ' resource string 20373 and whose PlaneElem is this element are checked. A column-1
            ' force above YieldStrength flags the segment, and on first flagging its full force is
            ' removed as equal and opposite end forces along Beta: Beta 0 and force 80 give (80,
            ' 0, −80, 0).
            For idx = 1 To UBound(ElementShapeFunctions.Segments, 1)
                If ElementShapeFunctions.Segments(idx).Stage <= stage Then
                    If ElementShapeFunctions.Segments(idx).Behaviour = ResourceStrings.GetString(20373) And ElementShapeFunctions.Segments(idx).PlaneElem = ModelData.LocalElements(el).GlobalName Then
                        If Math.Abs(segmentForces(idx, 1)) > ModelData.BeamMaterials(ElementShapeFunctions.Segments(idx).MaterialType).YieldStrength Then
                            If Not ElementShapeFunctions.Segments(idx).Yielded Then
                                endForces(1, 1) = Math.Abs(Math.Abs(segmentForces(idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(idx).MaterialType).YieldStrength) * Math.Cos(ElementShapeFunctions.Segments(idx).Beta)
                                endForces(2, 1) = Math.Abs(Math.Abs(segmentForces(idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(idx).MaterialType).YieldStrength) * Math.Sin(ElementShapeFunctions.Segments(idx).Beta)
                                endForces(3, 1) = -Math.Abs(Math.Abs(segmentForces(idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(idx).MaterialType).YieldStrength) * Math.Cos(ElementShapeFunctions.Segments(idx).Beta)
                                endForces(4, 1) = -Math.Abs(Math.Abs(segmentForces(idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(idx).MaterialType).YieldStrength) * Math.Sin(ElementShapeFunctions.Segments(idx).Beta)
                                ' ComputeShapeMatrices takes the segment index and the four end
                                ' forces and returns nodalForces over the element's freedoms,
                                ' removed from internalForces where steering is nonzero.
                                ElementSolver.ComputeShapeMatrices(idx, endForces, nodalForces)
                                segmentDofs = dofCount
                                For dof = 1 To segmentDofs
                                    If steering(el, dof) <> 0 Then
                                        internalForces(steering(el, dof)) = internalForces(steering(el, dof)) - nodalForces(dof, 1)
                                    End If
                                Next dof
                            End If
                            ' The flag stays set for the rest of the step, so later iterations
                            ' subtract nothing more for this segment until its force falls to
                            ' YieldStrength or below, or the next step clears the flags.
                            ElementShapeFunctions.Segments(idx).Yielded = True
                        Else
                            ElementShapeFunctions.Segments(idx).Yielded = False
                        End If
                    End If
                End If
            Next idx

            ' With a rebuild, AssembleElements fills segmentStiffness for this element,
            ' AddMatrixBlock combines it with elementStiffness, and the result is assembled at the
            ' element's steering row.
            If ConfigState.UpdateStiffness = 1 Then
                ElementShapeFunctions.AssembleElements(ModelData.LocalElements(el).GlobalName, segmentStiffness, stage)
                FemKernels.AddMatrixBlock(dofCount, elementStiffness, segmentStiffness)
                FemKernels.MatrixBuilder(stiffness, segmentStiffness, steering, diagonalPointers, dofCount, el)
            End If
        Next el

        ' boltIndex counts only active bolts with Behaviour 20373 and ModelType 20381 and selects
        ' their boltForces row; the equation map Grid is read at the bolt's model index idx.
        boltIndex = 0
        For idx = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(idx).Stage <= stage Then
                If ModelData.BoltElements(idx).Behaviour = ResourceStrings.GetString(20373) And ModelData.BoltElements(idx).ModelType = ResourceStrings.GetString(20381) Then
                    boltIndex += 1
                    ' The column-1 axial force is compared with the YieldStrength of the bolt's
                    ' beam material; the end forces use its full magnitude, as for segments.
                    If Math.Abs(boltForces(boltIndex, 1)) > ModelData.BeamMaterials(ModelData.BoltElements(idx).MaterialType).YieldStrength Then
                        If Not ModelData.BoltElements(idx).Yielded Then
                            If ModelData.BoltElements(idx).XValues(2) - ModelData.BoltElements(idx).XValues(1) <> 0 Then
                                ' Atan2 keeps the direction from end 1 to end 2, so swapping the
                                ' ends gives the same pair of end forces. A vertical bolt takes
                                ' ±π/2 directly, which avoids dividing by zero.
                                angle = Math.Atan2(ModelData.BoltElements(idx).YValues(2) - ModelData.BoltElements(idx).YValues(1), ModelData.BoltElements(idx).XValues(2) - ModelData.BoltElements(idx).XValues(1))
                            Else
                                ' When both ends coincide, Math.Sign gives 0 and the angle is 0,
                                ' so the end forces lie along x.
                                angle = Math.Sign(ModelData.BoltElements(idx).YValues(2) - ModelData.BoltElements(idx).YValues(1)) * 1.57079635
                            End If
                            endForces(1, 1) = Math.Abs(Math.Abs(boltForces(boltIndex, 1))) * Math.Cos(angle)
                            endForces(2, 1) = Math.Abs(Math.Abs(boltForces(boltIndex, 1))) * Math.Sin(angle)
                            endForces(3, 1) = -Math.Abs(Math.Abs(boltForces(boltIndex, 1))) * Math.Cos(angle)
                            endForces(4, 1) = -Math.Abs(Math.Abs(boltForces(boltIndex, 1))) * Math.Sin(angle)

                            ' Bolt freedoms are 12, 24, 16 and 32 for modes 1 to 4; nodalForces is
                            ' resized to that and ElementSolver.BuildElementMatrices spreads the
                            ' four end forces over them.
                            Select Case SolverState.Mode
                                Case 1
                                    boltDofs = 12
                                Case 2
                                    boltDofs = 24
                                Case 3
                                    boltDofs = 16
                                Case 4
                                    boltDofs = 32
                            End Select

                            ReDim nodalForces(boltDofs, 1)
                            ElementSolver.BuildElementMatrices(idx, endForces, nodalForces)

                            For dof = 1 To boltDofs
                                If SolverState.Grid(idx, dof) <> 0 Then
                                    ' Zero entries of Grid mark restrained freedoms and are
                                    ' skipped.
                                    internalForces(SolverState.Grid(idx, dof)) = internalForces(SolverState.Grid(idx, dof)) - nodalForces(dof, 1)
                                End If
                            Next dof
                        End If
                        ModelData.BoltElements(idx).Yielded = True
                    Else
                        ModelData.BoltElements(idx).Yielded = False
                    End If
                End If
            End If
        Next idx

        ' geoIndex counts every geosynthetic active at this stage, as the rows of Lookup do.
        geoIndex = 0
        ' Forces are read by model index idx, equation rows by geoIndex. Only Behaviour 20373
        ' members are checked; a horizontal member from node 1 to node 2 carrying 50 gets end
        ' forces (50, 0, −50, 0), subtracted straight from the four Lookup freedoms with no shape
        ' mapping.
        For idx = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(idx).Stage <= stage Then
                geoIndex += 1
                If ModelData.GeosyntheticElements(idx).Behaviour = ResourceStrings.GetString(20373) Then
                    If Math.Abs(geoForces(idx, 1)) > ModelData.BeamMaterials(ModelData.GeosyntheticElements(idx).MaterialType).YieldStrength Then
                        If Not ModelData.GeosyntheticElements(idx).Yielded Then
                            If ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(1)).XCoordinate <> 0 Then
                                angle = Math.Atan2(ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(1)).YCoordinate, ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(1)).XCoordinate)
                            Else
                                angle = Math.Sign(ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(idx).Nodes(1)).YCoordinate) * 1.57079635
                            End If
                            endForces(1, 1) = Math.Abs(geoForces(idx, 1)) * Math.Cos(angle)
                            endForces(2, 1) = Math.Abs(geoForces(idx, 1)) * Math.Sin(angle)
                            endForces(3, 1) = -Math.Abs(geoForces(idx, 1)) * Math.Cos(angle)
                            endForces(4, 1) = -Math.Abs(geoForces(idx, 1)) * Math.Sin(angle)

                            For dof = 1 To 4
                                If SolverState.Lookup(geoIndex, dof) <> 0 Then
                                    internalForces(SolverState.Lookup(geoIndex, dof)) = internalForces(SolverState.Lookup(geoIndex, dof)) - endForces(dof, 1)
                                End If
                            Next dof
                        End If
                        ModelData.GeosyntheticElements(idx).Yielded = True
                    Else
                        ModelData.GeosyntheticElements(idx).Yielded = False
                    End If
                End If
            End If
        Next idx

        ' Yielded bolts and geosynthetics add no stiffness. Active liners always add theirs. Each
        ' counter packs rows of the map used for assembly, and counts yielded members too, as the
        ' map's rows do.
        If ConfigState.UpdateStiffness = 1 Then
            ' Modes 1 and 3 use BuildTrussElement and modes 2 and 4 ComputeBeamGeometry, each
            ' assembled through Grid with the same freedom count as the bolt section above.
            boltCounter = 0
            For el = 1 To UBound(ModelData.BoltElements, 1)
                ' With three active bolts of this type where the second has yielded, the third is
                ' still assembled at row 3, not row 2.
                If ModelData.BoltElements(el).ModelType = ResourceStrings.GetString(20381) And ModelData.BoltElements(el).Stage <= stage Then boltCounter += 1
                If ModelData.BoltElements(el).ModelType = ResourceStrings.GetString(20381) And ModelData.BoltElements(el).Stage <= stage And Not ModelData.BoltElements(el).Yielded Then
                    Select Case SolverState.Mode
                        Case 1
                            ElementShapeFunctions.BuildTrussElement(boltStiffness, el)
                            FemKernels.MatrixBuilder(stiffness, boltStiffness, SolverState.Grid, diagonalPointers, 12, boltCounter)
                        Case 2
                            BeamGeometry.ComputeBeamGeometry(boltStiffness, el)
                            FemKernels.MatrixBuilder(stiffness, boltStiffness, SolverState.Grid, diagonalPointers, 24, boltCounter)
                        Case 3
                            ElementShapeFunctions.BuildTrussElement(boltStiffness, el)
                            FemKernels.MatrixBuilder(stiffness, boltStiffness, SolverState.Grid, diagonalPointers, 16, boltCounter)
                        Case 4
                            BeamGeometry.ComputeBeamGeometry(boltStiffness, el)
                            FemKernels.MatrixBuilder(stiffness, boltStiffness, SolverState.Grid, diagonalPointers, 32, boltCounter)
                    End Select
                End If
            Next el

            geoIndex = 0
            For el = 1 To UBound(ModelData.GeosyntheticElements, 1)
                ' Likewise two active geosynthetics with the first yielded put the second at
                ' Lookup row 2.
                If ModelData.GeosyntheticElements(el).Stage <= stage Then geoIndex += 1
                If ModelData.GeosyntheticElements(el).Stage <= stage And Not ModelData.GeosyntheticElements(el).Yielded Then
                    ' rodStiffness is reallocated, and so cleared, for each member before
                    ' BuildRodElement fills it; each unyielded member adds a 4 × 4 block at its
                    ' Lookup row.
                    ReDim rodStiffness(4, 4)
                    ElementShapeFunctions.BuildRodElement(rodStiffness, el)
                    FemKernels.MatrixBuilder(stiffness, rodStiffness, SolverState.Lookup, diagonalPointers, 4, geoIndex)
                End If
            Next el

            ' Each active liner adds a 6 × 6 block through Table at its packed row linerIndex; no
            ' yield test applies to liners here.
            linerIndex = 0
            For el = 1 To UBound(ModelData.LinerElements, 1)
                If ModelData.LinerElements(el).Stage <= stage Then
                    linerIndex += 1
                    ReDim linerStiffness(6, 6)
                    ElementShapeFunctions.BuildElementMatrix(el, linerStiffness)
                    FemKernels.MatrixBuilder(stiffness, linerStiffness, SolverState.Table, diagonalPointers, 6, linerIndex)
                End If
            Next el
        End If
    End Sub

End Module
