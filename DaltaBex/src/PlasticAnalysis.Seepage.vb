Partial Friend Module PlasticAnalysis
    ''' <summary>
    ''' Elements above the free surface in the last seepage iteration, by global element number.
    ''' ElementMatrixAssembler.AssembleElement divides their permeabilities by Penalty_Seepage.
    ''' </summary>
    Public DryElements() As Boolean

    ''' <summary>
    ''' SteadyStateAnalisys_OnlyGWT (AnalysisCode 0): no flow solve. In each stage the water table is the
    ''' polyline through the GWT points active in that stage, in array order, held level beyond its
    ''' ends. Every node takes the line's level above it as head, so the pressure is hydrostatic
    ''' below the line and zero above it. Without an active point the stage has no water.
    ''' </summary>
    Public Sub FillResultTable()
        Dim stage As Short
        Dim node, i, first, previous As Integer
        Dim found As Boolean
        Dim x, x1, x2, level As Double
        Dim head() As Double

        For stage = 1 To CShort(UBound(ModelData.Stages, 1))
            head = New Double(SolverState.NodeCount) {}
            For node = 1 To SolverState.NodeCount
                x = ModelData.Nodes(node).XCoordinate
                ' With no active point the head is the node's own height: pressure zero.
                level = ModelData.Nodes(node).YCoordinate
                found = False
                first = 0
                previous = 0
                For i = 1 To UBound(ModelData.GwtData, 1)
                    If ModelData.GwtData(i).StageStart <= stage And ModelData.GwtData(i).StageEnd >= stage Then
                        If first = 0 Then first = i
                        If previous <> 0 Then
                            x1 = ModelData.GwtData(previous).XCoordinate
                            x2 = ModelData.GwtData(i).XCoordinate
                            If (x - x1) * (x - x2) <= 0 And x1 <> x2 Then
                                level = ModelData.GwtData(previous).YCoordinate + (ModelData.GwtData(i).YCoordinate - ModelData.GwtData(previous).YCoordinate) * (x - x1) / (x2 - x1)
                                found = True
                                Exit For
                            End If
                        End If
                        previous = i
                    End If
                Next i
                ' Outside the line the level of its nearer end point holds.
                If Not found And first <> 0 Then
                    If Math.Abs(x - ModelData.GwtData(first).XCoordinate) <= Math.Abs(x - ModelData.GwtData(previous).XCoordinate) Then
                        level = ModelData.GwtData(first).YCoordinate
                    Else
                        level = ModelData.GwtData(previous).YCoordinate
                    End If
                End If
                head(node) = level
            Next node
            Call StorePorePressures(head, stage, True)
        Next stage
    End Sub

    ''' <summary>
    ''' SteadyStateAnalysisPartial (AnalysisCode 4): the steady-state seepage of every stage, heads and
    ''' pore pressures into ResultGrid10 and ResultGrid16. Pressures above the free surface stay
    ''' negative.
    ''' </summary>
    Public Sub BuildNodalOutput()
        Call SolveSeepage(False)
    End Sub

    ''' <summary>
    ''' SteadyStateAnalysisFull (AnalysisCode 7): the seepage with its free surface, then the linear solver
    ''' over the same stages with these pore pressures in its loads, for the effective stresses.
    ''' PorePressureEffect must be off when the run starts, since the one-unknown assembly has no
    ''' room for pore-pressure loads; it is switched on here after the seepage.
    ''' </summary>
    Public Sub BuildPlasticOutput()
        Call SolveSeepage(True)
        SolverState.PorePressureEffect = True
        SolverState.RunSolver(SolverState.SolutionType)
    End Sub

    ''' <summary>
    ''' The core of the seepage analyses. For each stage the nodes are renumbered through
    ''' SystemAssembler, one equation per active node; the skyline conductivity matrix comes from
    ''' BuildGlobalSystem with IFLAG True, fixed potentials enter by the penalty method and sinks
    ''' into the right-hand side, and the Cholesky routines give the nodal heads. With freeSurface
    ''' the solve is repeated up to noIteration_FreeSurface (SolverState.noIteration_FreeSurface) times: elements whose
    ''' mean pressure head is negative lie above the free surface and get their permeabilities
    ''' divided by Penalty_Seepage in the next solve, until that set no longer changes. With
    ''' freeSurface and Air_Type (SolverState.Air_Type) 0 the air above the free surface is at
    ''' atmospheric pressure, so pore pressures there are zero.
    ''' </summary>
    Private Sub SolveSeepage(ByRef freeSurface As Boolean)
        Dim stage As Short
        Dim activeNodes, activeElements, i, j, iteration, iterations, node As Integer
        Dim gaussPoints, nodesPerElement As Short
        Dim equations() As Integer
        Dim diagonals() As Integer
        Dim elementEquations(,) As Integer
        Dim conductivity() As Double
        Dim flow() As Double
        Dim head() As Double
        Dim pressureHead As Double
        Dim dry, changed As Boolean

        Select Case SolverState.Mode
            Case 1
                gaussPoints = 1
                nodesPerElement = 3
            Case 2
                gaussPoints = 3
                nodesPerElement = 6
            Case 3
                gaussPoints = 4
                nodesPerElement = 4
            Case 4
                gaussPoints = 4
                nodesPerElement = 8
        End Select
        elementEquations = New Integer(SolverState.ElementCount, nodesPerElement) {}
        DryElements = New Boolean(SolverState.ElementCount) {}
        iterations = 1
        If freeSurface Then iterations = SolverState.noIteration_FreeSurface

        For stage = 1 To CShort(UBound(ModelData.Stages, 1))
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel4TextChanged(ResourceStrings.GetString(19479) & CInt(stage))
            ModelData.NodeNumbers = New DaltaBex.Strutture.NodeNum_Type(SolverState.NodeCount) {}
            SystemAssembler.NumberStageNodes(stage, activeNodes, activeElements)
            ' The head is the only unknown of a node, so local node i is equation i.
            equations = New Integer(activeNodes) {}
            For i = 1 To activeNodes
                equations(i) = i
            Next i
            For i = 1 To SolverState.ElementCount
                DryElements(i) = False
            Next i
            ' Nodes outside the stage keep their own height as head: pressure zero.
            head = New Double(SolverState.NodeCount) {}
            For node = 1 To SolverState.NodeCount
                head(node) = ModelData.Nodes(node).YCoordinate
            Next node

            For iteration = 1 To iterations
                flow = New Double(activeNodes) {}
                diagonals = New Integer(activeNodes) {}
                FemKernels.BuildGlobalSystem(gaussPoints, SolverState.Stare, activeElements, activeNodes, conductivity, diagonals, flow, elementEquations, equations, equations, True, stage)
                FemKernels.AccumulateNodeValues(UBound(ModelData.FixedPotentials, 1), diagonals, conductivity, equations, flow, stage)
                SystemAssembler.AddPrescribedValues(UBound(ModelData.SinkLoads, 1), equations, flow, stage)
                LinearAlgebraKernels.CholeskyFactor(conductivity, diagonals, activeNodes)
                LinearAlgebraKernels.CholeskySolve(conductivity, flow, diagonals, activeNodes)
                For i = 1 To activeNodes
                    head(ModelData.NodeNumbers(i).GlobalName) = flow(i)
                Next i
                If Not freeSurface Then Exit For

                changed = False
                For i = 1 To activeElements
                    pressureHead = 0
                    For j = 1 To nodesPerElement
                        node = ModelData.Elements(ModelData.LocalElements(i).GlobalName).Nodes(j)
                        pressureHead = pressureHead + head(node) - ModelData.Nodes(node).YCoordinate
                    Next j
                    dry = pressureHead < 0
                    If dry <> DryElements(ModelData.LocalElements(i).GlobalName) Then
                        DryElements(ModelData.LocalElements(i).GlobalName) = dry
                        changed = True
                    End If
                Next i
                If Not changed Then Exit For
            Next iteration

            Call StorePorePressures(head, stage, freeSurface And SolverState.Air_Type = 0)
        Next stage
        DaltaBex.Solver.FrmAnalysisEventManager.RaiseLabel4TextChanged("")
    End Sub

    ''' <summary>
    ''' Writes the nodal results of a stage, with the row set to node number plus one. ResultGrid10
    ''' takes the head in column 4 * stage - 3, the pressure head in 4 * stage - 2 and the pore
    ''' pressure in 4 * stage - 1; ResultGrid16 takes the pore pressure in column stage. These are
    ''' the cells FemKernels.BuildGlobalSystem reads for WaterInfluence 2 and 1. The pore pressure
    ''' is the pressure head times UnitWeightPoreWater (SolverState.UnitWeightPoreWater); with
    ''' zeroAboveSurface a negative one is set to zero.
    ''' </summary>
    Private Sub StorePorePressures(ByRef head() As Double, ByRef stage As Short, ByRef zeroAboveSurface As Boolean)
        Dim node As Integer
        Dim pressureHead, pressure As Double
        For node = 1 To SolverState.NodeCount
            pressureHead = head(node) - ModelData.Nodes(node).YCoordinate
            pressure = pressureHead * SolverState.UnitWeightPoreWater
            If zeroAboveSurface And pressure < 0 Then pressure = 0
            ModelData.ResultGrid10(node + 1, 4 * stage - 3) = head(node)
            ModelData.ResultGrid10(node + 1, 4 * stage - 2) = pressureHead
            ModelData.ResultGrid10(node + 1, 4 * stage - 1) = pressure
            ModelData.ResultGrid16(node + 1, stage) = pressure
        Next node
    End Sub
End Module
