' Runs a staged analysis in which each stage's load is applied in steps, with each step iterated
' until CheckConvergence reports success or the iteration cap ic is reached. For each stage
' RunAnalysis numbers nodes and degrees of freedom and assembles the system. It factors the matrix
' once and reuses that factor for every solve in the stage. Within each iteration
' ConvergenceControl copies the current solution into node and liner arrays for the element
' checks. After each step AccumulateNodalResults adds the step's displacements to running totals
' in centimetres. At the end of each stage BuildConnectivityTable writes those totals into
' ModelData.MatrixB.
Partial Module ElementSolver
    ''' <summary>
    ''' Adds one load step's solved displacements to running totals. For node position i, the x and
    ''' y degree-of-freedom numbers are found through the node's LocalName in C and D, and entries
    ''' 2i-1 and 2i of B receive the value times 100. Liner rows in Sim and Sew are reached through
    ''' SolverState.Table, whose rows follow the order of the liners active at stage liIstaz.
    ''' </summary>
    Public Sub AccumulateNodalResults(ByRef B() As Double, ByRef U() As Double, ByRef lN As Integer, ByRef C() As Integer, ByRef D() As Integer,
                 ByRef liIstaz As Integer, ByRef Sew(,) As Double, ByRef Sim(,) As Double)
        Dim i As Integer
        Dim ipt As Short
        Dim ki As Short
        For i = 1 To lN
            ' B is indexed by position i, but the DOF tables are indexed by LocalName. A DOF
            ' number of 0 marks a fixed direction, which gets nothing added.
            If C(ModelData.NodeNumbers(i).LocalName) <> 0 Then
                'Se non fisso
                B(2 * i - 1) = B(2 * i - 1) + U(C(ModelData.NodeNumbers(i).LocalName)) * 100 '[cm]
            End If
            If D(ModelData.NodeNumbers(i).LocalName) <> 0 Then
                'Se non fisso
                B(2 * i) = B(2 * i) + U(D(ModelData.NodeNumbers(i).LocalName)) * 100 '[cm]
            End If
        Next i
        ' ipt counts only active liners, so it is the Table row. For example, if liner 1 is
        ' inactive and liners 2 and 3 are active, liner 2 reads row 1 and liner 3 reads row 2.
        ipt = 0
        For ki = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(ki).Stage <= liIstaz Then
                ipt = ipt + 1
                ' Table columns 1, 2, 4 and 5 go to Sim columns 1 to 4, scaled to cm. Columns 3
                ' and 6 go to Sew without scaling.
                Sim(ki, 1) = Sim(ki, 1) + U(SolverState.Table(ipt, 1)) * 100 '[cm]
                Sim(ki, 2) = Sim(ki, 2) + U(SolverState.Table(ipt, 2)) * 100 '[cm]
                Sim(ki, 3) = Sim(ki, 3) + U(SolverState.Table(ipt, 4)) * 100 '[cm]
                Sim(ki, 4) = Sim(ki, 4) + U(SolverState.Table(ipt, 5)) * 100 '[cm]
                Sew(ki, 1) = Sew(ki, 1) + U(SolverState.Table(ipt, 3))
                Sew(ki, 2) = Sew(ki, 2) + U(SolverState.Table(ipt, 6))
            End If
        Next ki
    End Sub

    ''' <summary>
    ''' Unlike AccumulateNodalResults, this overwrites B and Sim with the current solve instead of
    ''' adding to them, so they hold this iteration's raw values with no cm scaling. Nodes and
    ''' liners are looked up through the same DOF tables and Table rows.
    ''' </summary>
    Public Sub ConvergenceControl(ByRef B() As Double, ByRef Sim(,) As Double, ByRef U() As Double, ByRef lN As Integer,
                 ByRef i() As Integer, ByRef m() As Integer, ByRef liIstaz As Integer)
        Dim ipt As Integer
        Dim ii As Short
        Dim ki As Short
        Dim ir As Integer
        For ipt = 1 To lN
            ' For a zero-based array U.Count is UBound+1, so the guard accepts any index up to
            ' UBound(U) and skips a DOF number past the end of U.
            If i(ModelData.NodeNumbers(ipt).LocalName) <> 0 Then
                'Se non fisso
                If i(ModelData.NodeNumbers(ipt).LocalName) < U.Count Then B(2 * ipt - 1) = U(i(ModelData.NodeNumbers(ipt).LocalName)) 'Avoid failure with mass nodes
            End If
            If m(ModelData.NodeNumbers(ipt).LocalName) <> 0 Then
                'Se non fisso
                If m(ModelData.NodeNumbers(ipt).LocalName) < U.Count Then B(2 * ipt) = U(m(ModelData.NodeNumbers(ipt).LocalName))   'Avoid failure with mass nodes
            End If
        Next ipt
        ii = 0
        For ki = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(ki).Stage <= liIstaz Then
                ii = ii + 1
                ' All six Table columns are copied straight into Sim columns 1 to 6, so Sim needs
                ' at least six columns, as LinerResults has.
                For ir = 1 To 6
                    If SolverState.Table(ii, ir) < U.Count Then Sim(ki, ir) = U(SolverState.Table(ii, ir))
                Next ir
            End If
        Next ki
    End Sub

    ''' <summary>
    ''' Writes one stage's node totals into ModelData.MatrixB. Row ih+1 holds node ih, with its
    ''' number in column 0, and stage ic owns the column pair 2ic-1 and 2ic. For example, stage 3
    ''' writes x to column 5 and y to column 6. Rows 0 and 1 are not written here.
    ''' </summary>
    Public Sub BuildConnectivityTable(ByRef iP As Integer, ByRef i() As Integer, ByRef ib() As Integer, ByRef B() As Double, ByRef ic As Integer)
        Dim ih As Integer
        For ih = 1 To iP
            ModelData.MatrixB(ih + 1, 0) = ih
            ModelData.MatrixB(ih + 1, 1 + 2 * ic - 2) = B(2 * ih - 1)
            ModelData.MatrixB(ih + 1, 2 + 2 * ic - 2) = B(2 * ih)
        Next ih
    End Sub

    ''' <summary>
    ''' When AnalysisCode is 2, liIstaz sets the number of load steps for the StageStart stage. ic
    ''' is both the iteration cap for each step and the progress bar maximum, and dt is passed to
    ''' CheckConvergence. The stage loop stops at the first step that uses all ic iterations.
    ''' </summary>
    Public Sub RunAnalysis(ByRef liIstaz As Integer, ByRef dt As Single, ByRef ic As Integer)
        Dim maxDelta As Double
        Dim SegLoad(,) As Double
        Dim SegRes(,) As Double
        Dim GeoLoad(,) As Double
        Dim GeoRes(,) As Double
        Dim BoltLoad(,) As Double
        Dim BoltRes(,) As Double
        Dim LinerForces(,) As Double
        Dim LinerResults(,) As Double
        Dim LinerSew(,) As Double
        Dim LinerSim(,) As Double
        Dim NodeDispl() As Double
        Dim TotalDispl() As Double
        Dim Stif(,,) As Double
        Dim Stiodf(,,) As Double
        Dim Printf(,) As Double
        Dim Sti(,,) As Double
        Dim liclm(,) As Integer
        Dim cvergi As Boolean
        Dim mp As Short
        Dim iStage As Short
        Dim nElems As Integer
        Dim nNodes As Integer
        Dim j As Integer
        Dim l As Short
        Dim lZE As Integer
        Dim DofX() As Integer
        Dim DofY() As Integer
        Dim LoadVec() As Double
        Dim LoadVec0() As Double
        Dim PPj() As Double
        Dim PrevDisp() As Double
        Dim PrescDisp() As Double
        Dim StiffA() As Double
        Dim IA() As Integer
        Dim IHR2 As Short
        Dim OnK As Short
        Dim OnH_n As Short
        Dim TimeStep As Double
        Dim PPj_New As Double
        Dim ErrNorm As Double
        Dim ijh As Short
        Dim EPSILON As Single
        Dim Z2 As Short
        Dim nExtra As Short
        Dim locNode As Short

        ' Mode sets IHR2, the third dimension of the stress arrays, and the width of liclm. Mode 1
        ' gives 1 and 6, mode 2 gives 3 and 12, mode 3 gives 4 and 8, and mode 4 gives 4 and 16.
        Select Case SolverState.Mode
            Case 1
                IHR2 = 1
                ReDim Stif(4, SolverState.ElementCount, IHR2)
                ReDim Stiodf(4, SolverState.ElementCount, IHR2)
                ReDim Printf(SolverState.ElementCount, IHR2)
                ReDim liclm(SolverState.ElementCount, 6)
            Case 2
                IHR2 = 3
                ReDim Stif(4, SolverState.ElementCount, IHR2)
                ReDim Stiodf(4, SolverState.ElementCount, IHR2)
                ReDim Printf(SolverState.ElementCount, IHR2)
                ReDim liclm(SolverState.ElementCount, 12)
            Case 3
                IHR2 = 4
                ReDim Stif(4, SolverState.ElementCount, IHR2)
                ReDim Stiodf(4, SolverState.ElementCount, IHR2)
                ReDim Printf(SolverState.ElementCount, IHR2)
                ReDim liclm(SolverState.ElementCount, 8)
            Case 4
                IHR2 = 4
                ReDim Stif(4, SolverState.ElementCount, IHR2)
                ReDim Stiodf(4, SolverState.ElementCount, IHR2)
                ReDim Printf(SolverState.ElementCount, IHR2)
                ReDim liclm(SolverState.ElementCount, 16)
        End Select
        ' These totals cover every model node, two entries per node, and persist across stages.
        ' The per-stage vectors below are sized from each stage's own node count.
        lZE = 2 * SolverState.NodeCount
        ReDim TotalDispl(lZE)
        FiniteElementMath.ZeroVector(TotalDispl, lZE)
        ReDim NodeDispl(lZE)
        FiniteElementMath.ZeroVector(NodeDispl, lZE)
        For j = 1 To UBound(Printf, 1)
            For l = 1 To UBound(Printf, 2)
                Printf(j, l) = 0
            Next l
        Next j
        FiniteElementMath.InitializeStresses(Stif, Stiodf, IHR2, SolverState.ElementCount)
        ReDim LinerForces(UBound(ModelData.LinerElements), 6)
        For j = 1 To UBound(ModelData.LinerElements)
            For l = 1 To 6
                LinerForces(j, l) = 0
            Next l
        Next j
        ReDim BoltLoad(UBound(ModelData.BoltElements), 2)
        ReDim BoltRes(UBound(ModelData.BoltElements), 2)
        ' Z2 counts only bolts whose ModelType matches resource string 19504, so those bolts' rows
        ' are packed at the top of BoltLoad and BoltRes.
        Z2 = 0
        For j = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(j).ModelType = ResourceStrings.GetString(19504) Then
                Z2 = Z2 + 1
                For l = 1 To 2
                    BoltLoad(Z2, l) = 0
                    BoltRes(Z2, l) = 0
                Next l
            End If
        Next j
        ReDim GeoLoad(UBound(ModelData.GeosyntheticElements), 2)
        ReDim GeoRes(UBound(ModelData.GeosyntheticElements), 2)
        For j = 1 To UBound(ModelData.GeosyntheticElements)
            For l = 1 To 2
                GeoLoad(j, l) = 0
                GeoRes(j, l) = 0
            Next l
        Next j
        ReDim LinerSew(UBound(ModelData.LinerElements), 2)
        ReDim LinerSim(UBound(ModelData.LinerElements), 4)
        ReDim LinerResults(UBound(ModelData.LinerElements), 6)
        For j = 1 To UBound(ModelData.LinerElements)
            LinerSew(j, 1) = 0
            LinerSew(j, 2) = 0
            LinerSim(j, 1) = 0
            LinerSim(j, 2) = 0
            LinerSim(j, 3) = 0
            LinerSim(j, 4) = 0
        Next j
        ModelData.ResultGrid4 = Nothing
        ModelData.ResultGrid12 = Nothing
        cvergi = True
        ' Modes 1 and 2 build segments through ElementShapeFunctions and other modes through
        ' BeamGeometry. Every segment's Yielded flag is then cleared before the first stage.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If
        For j = 1 To UBound(ElementShapeFunctions.Segments)
            ElementShapeFunctions.Segments(j).Yielded = False
        Next j
        For iStage = 1 To UBound(ModelData.Stages)
            ' SegLoad and SegRes are created only for stage 1, so their contents carry over from
            ' stage to stage.
            If iStage = 1 Then
                ReDim SegLoad(UBound(ElementShapeFunctions.Segments), 6)
                ReDim SegRes(UBound(ElementShapeFunctions.Segments), 6)
                For j = 1 To UBound(ElementShapeFunctions.Segments)
                    For l = 1 To 2
                        SegLoad(j, l) = 0
                        SegRes(j, l) = 0
                    Next l
                Next j
            End If
            ' ReDim without Preserve empties both grids at the start of every stage.
            ReDim ModelData.ResultGrid12(UBound(ElementShapeFunctions.Segments) + 1, 6 * UBound(ModelData.Stages))
            ReDim ModelData.ResultGrid4(UBound(ElementShapeFunctions.Segments) + 1, 6 * UBound(ModelData.Stages))
            ' NodeNumbers is rebuilt for each stage by NumberStageNodes, which also sets nNodes
            ' and nElems for the sizes below.
            ReDim ModelData.NodeNumbers(SolverState.NodeCount)
            SystemAssembler.NumberStageNodes(iStage, nNodes, nElems)
            ReDim DofX(nNodes)
            ReDim DofY(nNodes)
            ReDim Sti(4, IHR2, nElems)
            lZE = 2 * nNodes
            SystemAssembler.ApplyFixedConstraints(nNodes, SolverState.FixedNodeCount, DofX, DofY, iStage)
            SystemAssembler.NumberDegreesOfFreedom(nNodes, lZE, DofX, DofY)
            ' Total takes lZE as NumberDegreesOfFreedom leaves it, before the liner extras are
            ' added below.
            SolverState.Total = lZE
            SystemAssembler.BuildElementDofArrays(SolverState.Total, DofX, DofY)
            ' Each node liner used by an active liner adds 3 extra unknowns if its global node is
            ' outside Nodes or unnumbered in this stage, and 1 otherwise. Exit For makes each node
            ' liner count once. For example, one of each gives nExtra = 4, so every system vector
            ' grows by 4.
            nExtra = 0
            For j = 1 To UBound(ModelData.NodeLiners)
                locNode = ModelData.NodeLiners(j).LocalNode
                For l = 1 To UBound(ModelData.LinerElements)
                    If ModelData.LinerElements(l).Stage <= iStage Then
                        If locNode = ModelData.LinerElements(l).LNodes(1) Or locNode = ModelData.LinerElements(l).LNodes(2) Then
                            If ModelData.NodeLiners(j).GlobalNode > UBound(ModelData.Nodes) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(j).GlobalNode).LocalName = 0 Then
                                nExtra = nExtra + 3
                            Else
                                nExtra = nExtra + 1
                            End If
                            Exit For
                        End If
                    End If
                Next l
            Next j
            lZE = lZE + nExtra
            ReDim LoadVec(lZE)
            ReDim LoadVec0(lZE)
            ReDim PPj(lZE)
            ReDim PrevDisp(lZE)
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar2MaxChanged(ic)
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar2MinChanged(0)
            ' PrescDisp is full length only when there are prescribed displacements. Otherwise a
            ' one-element array is still passed to AccumulateNodalLoads.
            If SolverState.PrescribedCount <> 0 Then
                ReDim PrescDisp(lZE)
                FiniteElementMath.ZeroVector(PrescDisp, lZE)
            Else
                ReDim PrescDisp(0)
            End If
            FiniteElementMath.ZeroVector(LoadVec, lZE)
            FiniteElementMath.ZeroVector(PrevDisp, lZE)
            ReDim IA(lZE)
            SolverState.Stare = 3
            FemKernels.BuildGlobalSystem(IHR2, SolverState.Stare, nElems, lZE, StiffA, IA, LoadVec, liclm, DofX, DofY, SolverState.SteadyState, iStage, Printf)
            SystemAssembler.CollectExcavationLoads(iStage, IHR2, SolverState.Stare, DofX, DofY, Stif, LoadVec)
            ' LoadVec0 keeps the assembled stage load, and each iteration scales it by TimeStep.
            ' LoadVec is zeroed for each step and added into each iteration's right-hand side,
            ' together with whatever ComputeElementForces leaves in it.
            FiniteElementMath.CopyVectorRange(LoadVec, LoadVec0, lZE)
            ' The spring and penalty calls come before CholeskyFactor, so whatever they add to
            ' StiffA is part of the factor that every solve in this stage uses.
            FemKernels.AccumulateStageLoads(SolverState.SpringCount, IA, StiffA, DofX, DofY, iStage)
            If SolverState.PrescribedCount <> 0 Then
                FemKernels.ApplySupportPenalties(SolverState.PrescribedCount, IA, StiffA, DofX, DofY, PrescDisp, iStage)
            End If
            ' The matrix is factored once per stage. Every iteration of every load step reuses the
            ' factor, and only the right-hand side changes.
            LinearAlgebraKernels.CholeskyFactor(StiffA, IA, lZE)
            ' PPj_New is the cumulative load factor within this stage.
            PPj_New = 0
            If SolverState.AnalysisCode = 6 Then
                mp = CShort(SolverState.LoadIncrement)
            End If
            ' Stages before StageStart get LoadIncrement increments, the StageStart stage gets liIstaz increments, and
            ' later stages get none, so their increment loop is skipped. If AnalysisCode is neither 2 nor
            ' 6, mp keeps the value from the previous stage.
            If SolverState.AnalysisCode = 2 Then
                If iStage < ConfigState.StageStart Then mp = CShort(SolverState.LoadIncrement)
                If iStage = ConfigState.StageStart Then mp = CShort(liIstaz)
                If iStage > ConfigState.StageStart Then mp = 0
            End If
            For ijh = 1 To mp
                If ijh = 1 Then
                    If liIstaz <> 0 Then
                        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar3MaxChanged(mp)
                    Else
                        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar3MaxChanged(1)
                    End If
                End If
                If ijh >= 1 Then
                    ' With AdjustLoadFactor, the first step is 1/LoadIncrement, and each later
                    ' step is scaled by the square root of SolverState.Code divided by the
                    ' iterations the previous step took. For example, Code 10 and 40 iterations
                    ' give a factor of 0.5, halving the step, while 10 iterations keep it
                    ' unchanged. Without it, LoadIncrement 4 gives steps of 0.25 and PPj_New
                    ' reaches 1.0 after four steps.
                    If SolverState.AdjustLoadFactor Then
                        EPSILON = 0.5
                        If ijh > 1 Then
                            TimeStep = (SolverState.Code / OnH_n) ^ EPSILON * TimeStep
                        Else
                            TimeStep = 1 / SolverState.LoadIncrement
                        End If
                    Else
                        TimeStep = 1 / SolverState.LoadIncrement
                    End If
                    PPj_New = PPj_New + TimeStep
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar2ValChanged(ijh)
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel3TextChanged(ResourceStrings.GetString(19960) & CStr(iStage) & ResourceStrings.GetString(19947) & CStr(ijh) & ResourceStrings.GetString(19849) & CStr(Math.Round(PPj_New, 4)))
                End If
                ' The iteration counter and error norm restart for each load step, and LoadVec and
                ' the Sti tensor are cleared.
                OnH_n = 0
                ErrNorm = 0
                FiniteElementMath.ZeroVector(LoadVec, lZE)
                ZeroTensorEntries(Sti, 4, IHR2, nElems)
                Do
                    OnH_n = OnH_n + 1
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar2ValChanged(OnH_n)
                    DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel2TextChanged(ResourceStrings.GetString(19793) & CStr(OnH_n) & ResourceStrings.GetString(19780) & CStr(Math.Round(ErrNorm, 7)))
                    ' The right-hand side is rebuilt each iteration from the scaled stage load,
                    ' nodal and prescribed loads, seismic forces when that action applies to this
                    ' stage, distributed loads, and finally LoadVec.
                    FiniteElementMath.ZeroVector(PPj, lZE)
                    ScaleVectorElements(PPj, LoadVec0, lZE, TimeStep)
                    AccumulateNodalLoads(SolverState.LoadCount, SolverState.PrescribedCount, DofX, DofY, PPj, PrescDisp, TimeStep, iStage)
                    If ConfigState.SeismicForceEvaluation = 2 And ModelData.SeismicStages(iStage).Action = ResourceStrings.GetString(19835) Then
                        AccumulateElementForces(ConfigState.NMODES, iStage, ConfigState.SeismicModalShape, DofX, DofY, PPj, TimeStep)
                    End If
                    AssembleTriangleLoads(SolverState.DistributedLoadCount, DofX, DofY, PPj, iStage, TimeStep)
                    FiniteElementMath.AddVectorsChecked(PPj, LoadVec, PPj, lZE)
                    LinearAlgebraKernels.CholeskySolve(StiffA, PPj, IA, lZE)
                    ' CheckConvergence compares against PrevDisp and sets OnK and ErrNorm. OnK is
                    ' forced to 0 on the first iteration, so a step takes at least two iterations
                    ' unless ic is 1.
                    CheckConvergence(PPj, PrevDisp, lZE, dt, OnK, ErrNorm)
                    If OnH_n = 1 Then OnK = 0
                    ' On the final iteration, whether converged or at the cap, LoadVec is cleared
                    ' before ComputeElementForces receives it.
                    If OnK = 1 Or OnH_n = ic Then
                        FiniteElementMath.ZeroVector(LoadVec, lZE)
                    End If
                    SolverState.Pass = 2
                    ' The segment and bolt yield checks below read the displacements just solved.
                    ConvergenceControl(NodeDispl, LinerResults, PPj, SolverState.NodeCount, DofX, DofY, iStage)
                    ' Pass 2 runs the segment, bolt and geosynthetic checks with their result
                    ' arrays. At stage end the same segment and bolt routines run with Pass 1 and
                    ' Nothing for results.
                    ElementShapeFunctions.BuildElementMatrices(iStage, NodeDispl, SegLoad, SolverState.Pass, SegRes)
                    ElementShapeFunctions.ComputeElementShapes(iStage, NodeDispl, BoltLoad, SolverState.Pass, BoltRes)
                    ElementShapeFunctions.AssembleYieldedElements(UBound(ModelData.GeosyntheticElements), iStage, PPj, GeoLoad, GeoRes)
                    ComputeElementForces(iStage, PPj, nElems, liclm, Stif, Stiodf, OnK, OnH_n, ic, LoadVec, Sti, Printf, SegRes, BoltRes, GeoRes)
                    ' Exit For leaves the load-step loop, not just the Do loop. With
                    ' GeoStaticStress 2, the first stage therefore stops after one iteration of
                    ' its first step and skips the accumulation and the ResultGrid18 row below.
                    If SolverState.GeoStaticStress = 2 And iStage = 1 Then Exit For
                Loop Until OnK = 1 Or OnH_n = ic
                ' Only the final iteration's PPj is added to the totals, once per load step, in
                ' cm.
                AccumulateNodalResults(TotalDispl, PPj, SolverState.NodeCount, DofX, DofY, iStage, LinerSew, LinerSim)
                ' With ResetDisplacementsToZero the totals gathered in stage 1 are discarded, so
                ' later stages start from zero displacement.
                If SolverState.ResetDisplacementsToZero And iStage = 1 Then
                    FiniteElementMath.ZeroVector(TotalDispl, 2 * SolverState.NodeCount)
                End If
                FindMaxAbs(TotalDispl, 2 * SolverState.NodeCount, maxDelta)
                ' The grid is resized to ijh rows: rows are stored one after another, so copying the
                ' old cells in order keeps the rows both grids have.
                Dim oldGrid(,) As Object = ModelData.ResultGrid18
                ReDim ModelData.ResultGrid18(ijh, UBound(oldGrid, 2))
                Array.Copy(oldGrid, ModelData.ResultGrid18, Math.Min(oldGrid.Length, ModelData.ResultGrid18.Length))
                ModelData.ResultGrid18(ijh, 0) = Math.Round(PPj_New, 4)
                ModelData.ResultGrid18(ijh, 2) = Math.Round(maxDelta, 6)
                ModelData.ResultGrid18(ijh, 1) = OnH_n
                ' The status depends on the iteration count alone. A step that used all ic
                ' iterations is marked with string 19713 and ends the analysis through cvergi,
                ' even if its last iteration met the tolerance.
                If OnH_n < ic Then
                    ModelData.ResultGrid18(ijh, 3) = ResourceStrings.GetString(19814)
                Else
                    ModelData.ResultGrid18(ijh, 3) = ResourceStrings.GetString(19713)
                    cvergi = False
                    If Not cvergi Then Exit For
                End If
            Next ijh
            ' Refreshes NodeDispl and LinerResults from the last solve before the end-of-stage
            ' element routines read them.
            ConvergenceControl(NodeDispl, LinerResults, PPj, SolverState.NodeCount, DofX, DofY, iStage)
            ' iStage selects this stage's column pair in MatrixB.
            BuildConnectivityTable(SolverState.NodeCount, DofX, DofY, TotalDispl, iStage)
            SolverState.Pass = 1
            ElementShapeFunctions.BuildElementMatrices(iStage, NodeDispl, SegLoad, SolverState.Pass, Nothing)
            ElementShapeFunctions.ComputeElementShapes(iStage, NodeDispl, BoltLoad, SolverState.Pass, Nothing)
            ElementShapeFunctions.AssembleStageElements(UBound(ModelData.LinerElements), TotalDispl, iStage, LinerSew, LinerSim, PPj, LinerForces)
            ElementShapeFunctions.AssembleBarStage(UBound(ModelData.GeosyntheticElements), TotalDispl, iStage, PPj, GeoLoad)
            WriteElementResults(SolverState.Mode, nElems, IHR2, Stif, Stiodf, iStage)
            NodalAverages.AverageNodalForces(SolverState.Stare, SolverState.ElementCount, iStage, 0)
            ' A failed step stops all remaining stages. The arrays below are released in either
            ' case.
            If Not cvergi Then Exit For
        Next iStage
        PPj = Nothing
        PrescDisp = Nothing
        LoadVec = Nothing
        Sti = Nothing
        Stif = Nothing
    End Sub
End Module
