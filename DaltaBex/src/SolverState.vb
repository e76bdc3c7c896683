''' <summary>
''' Holds the solver's shared counters and settings as module-level fields, and runs a staged finite
''' element analysis that reads them. Callers set Mode, ElementCount, NodeCount, LSB, Stare and the
''' load and constraint counts before calling RunSolver. RunSolver sizes working arrays once, then
''' loops over ModelData.Stages. For each stage it renumbers the active nodes, assembles and solves
''' a linear system, and hands the result to the stress recovery and element routines. ResetState
''' puts each field back to zero, False or Nothing. ConfigState supplies further settings, such as
''' SeismicForceEvaluation, that RunSolver reads.
''' </summary>
Friend Module SolverState

    ''' <summary>
    ''' RunSolver sets this to 1 and passes it unchanged to BuildElementMatrices and
    ''' ComputeElementShapes in every stage.
    ''' </summary>
    Public Pass As Short
    ''' <summary>
    ''' Selects the per-element layout in RunSolver. Values 1 to 4 size the arrays, and 1 or 2 also
    ''' choose ElementShapeFunctions.BuildSegments over BeamGeometry.
    ''' </summary>
    Public Mode As Short
    Public NodeCount As Integer
    Public ElementCount As Integer
    ''' <summary>
    ''' Used as the second dimension of the dense stiffness array in solverType 1, and passed to
    ''' AssembleStiffness and GaussSolve.
    ''' </summary>
    Public LSB As Integer
    Public NoRegions As Integer
    Public FixedNodeCount As Short
    Public AnalysisCode As Short
    Public GeoStaticStress As Short
    Public SolutionType As Short
    Public Threshold As Double
    ''' <summary>
    ''' RunSolver sets this to the node-based unknown count of the current stage, before the extra
    ''' liner unknowns are added.
    ''' </summary>
    Public Total As Integer
    Public Buffer As Integer()
    Public Weights As Integer()
    Public Offsets As Integer()
    Public Stare As Short
    Public GravityLoads As Boolean
    Public Matrix As Single(,)
    Public SpringCount As Short
    Public LoadCount As Short
    Public PrescribedCount As Short
    Public SteadyState As Boolean
    Public DistributedLoadCount As Short
    Public Penalty_Seepage As Double
    Public Air_Type As Short
    Public PorePressureEffect As Boolean
    ''' <summary>
    ''' When True, stage 1 zeroes stageDisplacements instead of accumulating nodal results. Later
    ''' stages always accumulate.
    ''' </summary>
    Public ResetDisplacementsToZero As Boolean
    Public Grid As Integer(,)
    Public Lookup As Integer(,)
    Public Table As Integer(,)
    Public NoIncrements As Short
    Public Tol As Single
    Public MaxIter As Short
    Public LoadIncrement As Double
    Public AdjustLoadFactor As Boolean
    Public Code As Short
    Public Label As String
    Public Alpha As Double
    Public Beta As Double
    Public Gamma As Double
    Public Delta As Double
    Public Epsilon As Double
    Public Zeta As Double
    Public InitFos As Single
    Public YieldSurfaceReturnErrorTolerance As Double
    Public MaxPlasticIterations As Short
    Public Height As Double
    Public UnitWeightPoreWater As Double
    Public noIteration_FreeSurface As Short
    Public Span As Short
    Public Drift As Double
    Public InsertReactions As Boolean
    Public PenaltyMass As Double
    Public SeismicInput As Short
    Public MaterialBedRock As Short
    Public EarthquakeCount As Short
    Public RigidBodyDisplacements As Boolean
    Public RelativeDisplacements As Boolean
    Public UpdateFrequency As Boolean
    Public MAXITERATIONS_ELA As Short
    Public TOLERANCE_ELA As Double
    Public ReducingFactor_ELA As Double
    Public DampingMethod As String
    Public nDamping As Double
    Public Beta_W As Double
    Public Gamma_W As Double
    Public SeismicTypeAnalysis As Short
    Public IsSealed As Boolean
    Public MonitorisedNodes As Short()

    ''' <summary>
    ''' Each numeric field becomes 0, each Boolean False, and each array or string Nothing. With
    ''' Mode 0 afterwards, no case in RunSolver's Select matches, so elementDofs stays Nothing and
    ''' gaussPoints stays 0 until Mode is set again.
    ''' </summary>
    Public Sub ResetState()
        Pass = 0
        Mode = 0
        NodeCount = 0
        ElementCount = 0
        LSB = 0
        NoRegions = 0
        FixedNodeCount = 0
        AnalysisCode = 0
        GeoStaticStress = 0
        SolutionType = 0
        Threshold = 0
        Total = 0
        Buffer = Nothing
        Weights = Nothing
        Offsets = Nothing
        Stare = 0
        GravityLoads = False
        Matrix = Nothing
        SpringCount = 0
        LoadCount = 0
        PrescribedCount = 0
        SteadyState = False
        DistributedLoadCount = 0
        Penalty_Seepage = 0
        Air_Type = 0
        PorePressureEffect = False
        ResetDisplacementsToZero = False
        Grid = Nothing
        Lookup = Nothing
        Table = Nothing
        NoIncrements = 0
        Tol = 0
        MaxIter = 0
        LoadIncrement = 0
        AdjustLoadFactor = False
        Code = 0
        Label = Nothing
        Alpha = 0
        Beta = 0
        Gamma = 0
        Delta = 0
        Epsilon = 0
        Zeta = 0
        InitFos = 0
        YieldSurfaceReturnErrorTolerance = 0
        MaxPlasticIterations = 0
        Height = 0
        UnitWeightPoreWater = 0
        noIteration_FreeSurface = 0
        Span = 0
        Drift = 0
        InsertReactions = False
        PenaltyMass = 0
        SeismicInput = 0
        MaterialBedRock = 0
        EarthquakeCount = 0
        RigidBodyDisplacements = False
        RelativeDisplacements = False
        UpdateFrequency = False
        MAXITERATIONS_ELA = 0
        TOLERANCE_ELA = 0
        ReducingFactor_ELA = 0
        DampingMethod = Nothing
        nDamping = 0
        Beta_W = 0
        Gamma_W = 0
        SeismicTypeAnalysis = 0
        IsSealed = False
        MonitorisedNodes = Nothing
    End Sub

    ''' <summary>
    ''' Runs every construction stage in turn. solverType 1 uses a dense system with Gaussian
    ''' elimination, and 2 uses a skyline system with Cholesky factorization. Mode, ElementCount,
    ''' NodeCount, LSB and Stare must be set before the call.
    ''' </summary>
    Public Sub RunSolver(ByRef solverType As Short)
        Dim activeElements As Integer
        Dim activeNodes As Integer
        Dim j As Short
        Dim nodeMap() As Integer
        Dim dofMap() As Integer
        Dim skyline() As Double
        Dim elementDofs(,) As Integer
        Dim gaussPoints As Short
        Dim segmentForces(,) As Double
        Dim extraDofs As Short
        Dim linerNode As Short
        Dim stageStress(,,) As Double
        Dim stageStrain(,,) As Double
        Dim gaussValues(,) As Double
        Dim stageDisplacements() As Double
        Dim totalDisplacements() As Double
        Dim linerStress(,) As Double
        Dim linerAxial(,) As Double
        Dim stage As Short
        Dim i As Integer
        Dim dofCount As Integer
        Dim loadVector() As Double
        Dim stiffness(,) As Double
        Dim columnPointers() As Integer
        Dim linerForces(,) As Double
        Dim geoForces(,) As Double
        Dim boltForces(,) As Double
        Dim boltCount As Short
        Dim linerEnds(,) As Double

        ' StageStart is also fixed at 1 here, so the stage loop below always begins at the first
        ' stage.
        Pass = 1
        ConfigState.StageStart = 1

        ' Only Modes 1 to 4 size elementDofs, gaussPoints and the result grids. Each grid has an
        ' upper bound of k * ElementCount + 1. For example, Mode 2 with ElementCount 10 gives 4 * 10 + 1 = 41,
        ' which is 42 rows.
        Select Case Mode
            Case 1
                ' The column bound of elementDofs is 6, 12, 8 or 16 for Modes 1 to 4. gaussPoints
                ' is 1, 3, 4 or 4, and it becomes the last bound of the stress, strain and Gauss
                ' value arrays.
                elementDofs = New Integer(ElementCount, 6) {}
                gaussPoints = 1
                ModelData.ResultGrid2 = New Object(ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(3 * ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(3 * ElementCount + 1, ModelData.Counter4) {}
            Case 2
                elementDofs = New Integer(ElementCount, 12) {}
                gaussPoints = 3
                ModelData.ResultGrid2 = New Object(4 * ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(6 * ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(4 * ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(6 * ElementCount + 1, ModelData.Counter4) {}
            Case 3
                elementDofs = New Integer(ElementCount, 8) {}
                gaussPoints = 4
                ModelData.ResultGrid2 = New Object(5 * ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(4 * ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(5 * ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(4 * ElementCount + 1, ModelData.Counter4) {}
            Case 4
                elementDofs = New Integer(ElementCount, 16) {}
                ModelData.ResultGrid2 = New Object(5 * ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(8 * ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(5 * ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(8 * ElementCount + 1, ModelData.Counter4) {}
                gaussPoints = 4
        End Select

        ' Index 0 to 4 of the first dimension gives five values per Gauss point. Mode 2 with
        ' ElementCount 10 gives New Double(4, 10, 3), which is 5 × 11 × 4 = 220 entries. These
        ' arrays are allocated once, so each stage starts from the values left by the one before.
        stageStress = New Double(4, ElementCount, gaussPoints) {}
        stageStrain = New Double(4, ElementCount, gaussPoints) {}
        gaussValues = New Double(ElementCount, gaussPoints) {}
        FiniteElementMath.InitializeStresses(stageStress, stageStrain, gaussPoints, ElementCount)
        For i = 1 To ElementCount
            For j = 1 To gaussPoints
                gaussValues(i, j) = 0
            Next
        Next

        ' Two unknowns per node, so NodeCount 50 gives upper bound 100. This count is recomputed
        ' each stage from the active nodes only.
        dofCount = 2 * NodeCount
        ' Both displacement vectors are sized from every node rather than from the active nodes,
        ' and are allocated before the stage loop, so they persist through all stages.
        stageDisplacements = New Double(dofCount) {}
        FiniteElementMath.ZeroVector(stageDisplacements, dofCount)
        totalDisplacements = New Double(dofCount) {}
        FiniteElementMath.ZeroVector(totalDisplacements, dofCount)

        ' The liner, bolt and geosynthetic loops start at index 1, so row 0 of each array is left
        ' untouched.
        linerForces = New Double(UBound(ModelData.LinerElements, 1), 6) {}
        For i = 1 To UBound(ModelData.LinerElements, 1)
            For j = 1 To 6
                linerForces(i, j) = 0
            Next
        Next

        ' boltCount packs matching bolts into consecutive rows. If only bolt elements 1 and 3 have
        ' the matching ModelType, they use rows 1 and 2. The array still has one row per bolt
        ' element.
        boltForces = New Double(UBound(ModelData.BoltElements, 1), 2) {}
        boltCount = 0
        For i = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(i).ModelType = ResourceStrings.GetString(19647) Then
                boltCount += 1
                For j = 1 To 2
                    boltForces(boltCount, j) = 0
                Next
            End If
        Next

        geoForces = New Double(UBound(ModelData.GeosyntheticElements, 1), 2) {}
        For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
            For j = 1 To 2
                geoForces(i, j) = 0
            Next
        Next

        linerAxial = New Double(UBound(ModelData.LinerElements, 1), 2) {}
        linerEnds = New Double(UBound(ModelData.LinerElements, 1), 4) {}
        ' Only linerAxial and linerEnds are zeroed in the loop below. linerStress keeps the zeros
        ' that a new Double array starts with.
        linerStress = New Double(UBound(ModelData.LinerElements, 1), 6) {}
        For i = 1 To UBound(ModelData.LinerElements, 1)
            linerAxial(i, 1) = 0
            linerAxial(i, 2) = 0
            linerEnds(i, 1) = 0
            linerEnds(i, 2) = 0
            linerEnds(i, 3) = 0
            linerEnds(i, 4) = 0
        Next

        ' Both grids are cleared here and rebuilt at stage 1. If Stages has no index above 0, the
        ' loop never runs and they stay Nothing.
        ModelData.ResultGrid4 = Nothing
        ModelData.ResultGrid12 = Nothing

        If Mode = 1 Or Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If

        ' segmentForces is allocated only at stage 1, so it carries over from one stage to the
        ' next. Both result grids are also allocated only at stage 1, so every stage's columns
        ' are kept. With 3 stages the column upper bound is 6 * 3 = 18, giving 19 columns.
        For stage = 1 To CShort(UBound(ModelData.Stages, 1))
            If stage = 1 Then
                ' Sized from ElementShapeFunctions.Segments as it stands after the BuildSegments
                ' call chosen by Mode above.
                segmentForces = New Double(UBound(ElementShapeFunctions.Segments, 1), 6) {}
                For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                    For j = 1 To 6
                        segmentForces(i, j) = 0
                    Next
                Next

                ModelData.ResultGrid12 = New Object(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1)) {}
                ModelData.ResultGrid4 = New Object(UBound(ElementShapeFunctions.Segments, 1) + 1, 6 * UBound(ModelData.Stages, 1)) {}
            End If

            ' Shows the resource text followed by the stage number, for example with stage 2 the
            ' number 2 is appended.
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel4TextChanged(ResourceStrings.GetString(19479) & CInt(stage))
            ' NodeNumbers is reallocated each stage, so a node numbered in an earlier stage reads
            ' LocalName 0 unless this stage numbers it again.
            ModelData.NodeNumbers = New DaltaBex.Strutture.NodeNum_Type(NodeCount) {}

            ' activeNodes and activeElements are read right after this call, to size nodeMap and
            ' dofMap and later for the skyline assembly and stress recovery.
            SystemAssembler.NumberStageNodes(stage, activeNodes, activeElements)
            nodeMap = New Integer(activeNodes) {}
            dofMap = New Integer(activeNodes) {}
            ' Starts at two unknowns per active node, for example 30 active nodes give 60. The
            ' constraint and numbering calls receive dofCount after this.
            dofCount = 2 * activeNodes
            SystemAssembler.ApplyFixedConstraints(activeNodes, FixedNodeCount, nodeMap, dofMap, stage)
            SystemAssembler.NumberDegreesOfFreedom(activeNodes, dofCount, nodeMap, dofMap)
            Total = dofCount
            SystemAssembler.BuildElementDofArrays(Total, nodeMap, dofMap)

            ' Each liner node adds unknowns once: 3 when its global node is outside this stage's
            ' numbering, otherwise 1. Exit For stops at the first liner element active by this
            ' stage that ends at the node. Two such nodes, one numbered and one not, give 1 + 3 =
            ' 4 extra unknowns.
            extraDofs = 0
            For i = 1 To UBound(ModelData.NodeLiners, 1)
                linerNode = CShort(ModelData.NodeLiners(i).LocalNode)
                For j = 1 To CShort(UBound(ModelData.LinerElements, 1))
                    If ModelData.LinerElements(j).Stage <= stage Then
                        If linerNode = ModelData.LinerElements(j).LNodes(1) Or linerNode = ModelData.LinerElements(j).LNodes(2) Then
                            ' OrElse stops evaluation before NodeNumbers is indexed whenever
                            ' GlobalNode is past UBound(ModelData.Nodes).
                            If ModelData.NodeLiners(i).GlobalNode > UBound(ModelData.Nodes, 1) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName = 0 Then
                                extraDofs += 3
                            Else
                                extraDofs += 1
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next

            dofCount = dofCount + extraDofs
            ' The same array goes to the solver and then to RecoverStresses and the result
            ' routines, so it carries the solved values forward through the rest of the stage.
            loadVector = New Double(dofCount) {}
            For i = 1 To dofCount
                loadVector(i) = 0
            Next

            ' Any solverType other than 1 or 2 builds no system, and loadVector reaches stress
            ' recovery still all zero.
            Select Case solverType
                Case 1
                    ' Dense path: one row per unknown and LSB columns. It assembles over
                    ' ElementCount and uses GravityLoads, where the skyline path uses
                    ' activeElements and SteadyState instead.
                    stiffness = New Double(dofCount, LSB) {}
                    FemKernels.AssembleStiffness(gaussPoints, Stare, ElementCount, dofCount, LSB, stiffness, loadVector, elementDofs, nodeMap, dofMap, GravityLoads, stageStress, stage)
                    FemKernels.ApplyNodalLoads(SpringCount, stiffness, nodeMap, dofMap)
                    SystemAssembler.ApplyNodalLoads(LoadCount, nodeMap, dofMap, loadVector, stage)
                    FemKernels.ApplyBoundaryPenalties(PrescribedCount, stiffness, nodeMap, dofMap, loadVector)
                    LinearAlgebraKernels.GaussSolve(LSB, dofCount, stiffness, loadVector)
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(Integer.MaxValue)
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(Integer.MaxValue)
                Case 2
                    ' columnPointers has upper bound dofCount, one slot per unknown plus index 0.
                    ' It is filled during BuildGlobalSystem and read by every later skyline call.
                    columnPointers = New Integer(dofCount) {}
                    FemKernels.BuildGlobalSystem(gaussPoints, Stare, activeElements, dofCount, skyline, columnPointers, loadVector, elementDofs, nodeMap, dofMap, SteadyState, stage, gaussValues)
                    FemKernels.AccumulateStageLoads(SpringCount, columnPointers, skyline, nodeMap, dofMap, stage)
                    SystemAssembler.ApplyNodalLoads(LoadCount, nodeMap, dofMap, loadVector, stage)
                    ' Surface loads are added only when SeismicForceEvaluation is 2 and this stage's seismic
                    ' action matches.
                    If ConfigState.SeismicForceEvaluation = 2 And ModelData.SeismicStages(stage).Action = ResourceStrings.GetString(19468) Then
                        SystemAssembler.AssembleSurfaceLoads(ConfigState.NMODES, stage, ConfigState.SeismicModalShape, nodeMap, dofMap, loadVector)
                    End If
                    SystemAssembler.AssembleEdgeLoads(DistributedLoadCount, nodeMap, dofMap, loadVector, stage)
                    ' Support penalties and excavation loads must be in place before
                    ' CholeskyFactor. The solve step works on the factored skyline, so later
                    ' changes to the matrix would not reach it.
                    FemKernels.ApplySupportPenalties(PrescribedCount, columnPointers, skyline, nodeMap, dofMap, loadVector, stage)
                    SystemAssembler.CollectExcavationLoads(stage, gaussPoints, Stare, nodeMap, dofMap, stageStress, loadVector)
                    LinearAlgebraKernels.CholeskyFactor(skyline, columnPointers, dofCount)
                    ' Progress is raised once after factorization and once after the solve.
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(Integer.MaxValue)
                    LinearAlgebraKernels.CholeskySolve(skyline, loadVector, columnPointers, dofCount)
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar4ValChanged(Integer.MaxValue)
            End Select

            ' Updates the stress, strain and Gauss value arrays allocated before the loop, so the
            ' next stage builds on them.
            StressRecovery.RecoverStresses(Stare, loadVector, nodeMap, dofMap, activeElements, elementDofs, stageStress, stageStrain, stage, gaussValues)
            NodalAverages.AverageNodalForces(Stare, ElementCount, stage, 0)

            If ResetDisplacementsToZero And stage = 1 Then
                ' Zeroes the full 2 * NodeCount length, not just this stage's active unknowns.
                FiniteElementMath.ZeroVector(stageDisplacements, 2 * NodeCount)
            Else
                ElementSolver.AccumulateNodalResults(stageDisplacements, loadVector, NodeCount, nodeMap, dofMap, stage, linerAxial, linerEnds)
            End If

            ElementSolver.ConvergenceControl(totalDisplacements, linerStress, loadVector, NodeCount, nodeMap, dofMap, stage)
            ElementSolver.BuildConnectivityTable(NodeCount, nodeMap, dofMap, stageDisplacements, stage)
            ' segmentForces and boltForces are allocated outside this stage's work, so each call
            ' adds to what earlier stages left. Pass stays 1 throughout.
            ElementShapeFunctions.BuildElementMatrices(stage, totalDisplacements, segmentForces, Pass, Nothing)
            ElementShapeFunctions.ComputeElementShapes(stage, totalDisplacements, boltForces, Pass, Nothing)
            ElementShapeFunctions.AssembleStageElements(UBound(ModelData.LinerElements, 1), stageDisplacements, stage, linerAxial, linerEnds, loadVector, linerForces)
            ElementShapeFunctions.AssembleBarStage(UBound(ModelData.GeosyntheticElements, 1), stageDisplacements, stage, loadVector, geoForces)
        Next

        ' Clears the stage label once every stage has run.
        DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel4TextChanged("")
    End Sub

End Module

''' <summary>
''' Shared analysis settings. SeismicForceEvaluation, Sample and Batch decide whether and how surface loads are
''' assembled.
''' </summary>
Friend Module ConfigState

    Public PseudoHorizontalAccelerationFactor As Double
    Public PseudoVerticalAccelerationFactor As Double
    ''' <summary>
    ''' RunSolver's skyline path assembles surface loads only when this is 2 and the stage's seismic
    ''' action matches.
    ''' </summary>
    Public SeismicForceEvaluation As Short
    ''' <summary>
    ''' Passed as is to AssembleSurfaceLoads, together with SeismicModalShape.
    ''' </summary>
    Public NMODES As Short
    Public SeismicModalShape As Short
    Public AverageInterfaces As Short
    Public WaterStrategy As Short
    Public WaterInfluence As Short
    Public PHI_C_REDUCTION As Short
    Public UpdateStiffness As Short
    Public VonMisses_ReturnAlgorithm As Short
    Public MohrCoulomb_ReturnAlgorithm As Short
    ''' <summary>
    ''' RunSolver sets this to 1 before its stage loop.
    ''' </summary>
    Public StageStart As Short
    Public GWTAnalysis As Boolean
    Public Codes As Integer()
    Public Sequence As Integer()
    Public MODEL_MASS_TYPE As Short
    Public ETOL As Double
    Public MAX_ITER As Integer

    ''' <summary>
    ''' Zeroes every setting. SeismicForceEvaluation 0 means surface loads are skipped until it is set again.
    ''' </summary>
    Public Sub ResetDefaults()
        PseudoHorizontalAccelerationFactor = 0
        PseudoVerticalAccelerationFactor = 0
        SeismicForceEvaluation = 0
        NMODES = 0
        SeismicModalShape = 0
        AverageInterfaces = 0
        WaterStrategy = 0
        WaterInfluence = 0
        PHI_C_REDUCTION = 0
        UpdateStiffness = 0
        VonMisses_ReturnAlgorithm = 0
        MohrCoulomb_ReturnAlgorithm = 0
        ' A zero here is replaced by 1 as soon as RunSolver starts.
        StageStart = 0
        GWTAnalysis = False
        Codes = Nothing
        Sequence = Nothing
        MODEL_MASS_TYPE = 0
        ETOL = 0
        MAX_ITER = 0
    End Sub

End Module
