Imports DaltaBex
Imports DaltaBex.Strutture

''' <summary>
''' The calling program's part: one small model, a plane-strain soil block (3-node triangles) on
''' supports, with nodal loads at its top, and the Solver built from it. Arrays are 1-based, slot 0
''' unused; "(0)" where a kind of item is absent.
''' </summary>
Public Module ExampleModel
    Public Columns As Integer = 4, Rows As Integer = 2
    Public Width As Double = 4, Height As Double = 2
    Public Nodes() As Node_Type
    Public Elements() As Element_Type
    Public ElementType As Short
    Public LSB As Integer
    ' The model and its settings: Build gives each its default.
    Public Materials() As Material_Type
    Public StrengthMaterials() As Strength_Material_Type
    Public HydraulicMaterials() As Hydraulic_Material_Type
    Public BeamMaterials() As BeamMaterial_Type
    Public Stages() As Staged_Type
    Public Geosynthetics() As Geosynthetic_Element_Type
    Public Bolts() As Bolt_Element_Type
    Public LinerNodes() As NodeLiner_Type
    Public LinerElements() As Liner_Element_Type
    Public FixedNodes() As FixedNodes_Type
    Public FixedPotentials() As FixedPotentials_Type
    Public Prescribed() As PrescribedDisplacements_Type
    Public Springs() As Springs_Type
    Public SeismicStages() As Staged_Construction_Seismic
    Public Loads(), DynamicLoads() As Loads_Type
    Public DistributedLoads() As Distributed_Loads_Type
    Public GravitationalLoads() As GravitationalLoads
    Public SinkLoads() As SinkLoads_Type
    Public GWT() As GWT_Type
    Public PrescribedAccelerations() As PrescribedAccelerations_Type
    Public Prop(,) As Single
    Public SolutionType, WaterStrategy, MassType, NoIncrements, MaxIter, WaterInfluence, SeismicInput, Stare As Short
    Public GravityLoads, PorePressureEffect As Boolean
    Public ModalCombo, DampingMethod As String
    Public Tol As Single
    Public BackupGroundWaterTable(,) As Object
    Public Earthquakes, NoRegions As Integer
    Public LoadIncrement As Double
    Public PhiCReduction As Short
    Public DTIM() As Double
    Public nStep() As Integer
    Public PGATime() As Single
    Public GroundAccelerations As List(Of Single())
    Public GOverGmax(,), DampingCurve(,), StrainCurve(,) As Double
    Public MonitorisedNodes() As Short

    ''' <summary>The token the hidden-string stand-in returns for string N.</summary>
    Public Function ResourceToken(ByVal n As Integer) As String
        Return "#" & n
    End Function

    ''' <summary>Builds the default model: mesh, one soil material, supports and top loads.</summary>
    Public Sub Build()
        Dim i, j, n As Integer
        ReDim Materials(1), HydraulicMaterials(0), StrengthMaterials(0), BeamMaterials(0), Stages(1), Geosynthetics(0)
        ReDim Bolts(0), LinerNodes(0), LinerElements(0), FixedPotentials(0), Springs(0), SeismicStages(1)
        ReDim DistributedLoads(0), GravitationalLoads(1), SinkLoads(0), GWT(0), Prop(15, 1)
        SolutionType = 2 : GravityLoads = False : WaterStrategy = 2 : MassType = 2 : Stare = 1 : ModalCombo = ResourceToken(20257)
        NoIncrements = 1 : MaxIter = 50 : Tol = 0.001 : BackupGroundWaterTable = Nothing
        PorePressureEffect = False : WaterInfluence = 1 : NoRegions = 1 : LoadIncrement = 1 : PhiCReduction = 0 : ElementType = 1
        SeismicInput = 1 : Earthquakes = 0 : DampingMethod = "" : GroundAccelerations = New List(Of Single())
        ReDim DTIM(0), nStep(0), PGATime(0), GOverGmax(0, 0), DampingCurve(0, 0), StrainCurve(0, 0)
        ReDim PrescribedAccelerations(0), DynamicLoads(0), MonitorisedNodes(0)
        ReDim Nodes((Columns + 1) * (Rows + 1))
        For j = 0 To Rows
            For i = 0 To Columns
                n = j * (Columns + 1) + i + 1
                Nodes(n).XCoordinate = Width * i / Columns
                Nodes(n).YCoordinate = Height * j / Rows
                Nodes(n).Name = n
            Next
        Next
        ReDim Elements(2 * Columns * Rows)
        n = 0
        For j = 0 To Rows - 1
            For i = 0 To Columns - 1
                Dim a As Integer = j * (Columns + 1) + i + 1
                AddTriangle(n, a, a + 1, a + Columns + 2)
                AddTriangle(n, a, a + Columns + 2, a + Columns + 1)
            Next
        Next
        LSB = 2 * (Columns + 2) + 1
        Materials(1).YoungModulus = 30000 : Materials(1).PoissonRatio = 0.3 : Materials(1).Number = 1
        Prop(1, 1) = 30000 : Prop(2, 1) = 0.3 : Prop(3, 1) = 1 : Prop(4, 1) = 18
        For i = 0 To 1
            Stages(i).Initialize() : GravitationalLoads(i).Initialize()
        Next
        Stages(1).Name = 1 : GravitationalLoads(1).Name = 1 : SeismicStages(1).Name = 1
        ' Supports: the base prescribed to zero in both directions, the sides fixed horizontally.
        ReDim Prescribed(0)
        ReDim FixedNodes(0)
        For n = 1 To UBound(Nodes)
            If Nodes(n).YCoordinate = 0 Then
                ReDim Preserve Prescribed(UBound(Prescribed) + 1)
                With Prescribed(UBound(Prescribed))
                    .Name = n : .X = "0" : .Y = "0" : .StageStart = 1 : .StageEnd = 1
                End With
            ElseIf Nodes(n).XCoordinate = 0 OrElse Nodes(n).XCoordinate = Width Then
                AddFixedNode(n, ResourceToken(19805), "")
            End If
        Next
        ' Nodal loads at the top.
        ReDim Loads(Columns + 1)
        For i = 1 To Columns + 1
            Loads(i).Name = Rows * (Columns + 1) + i
            Loads(i).YCoordinate = -100
            Loads(i).StageStart = 1 : Loads(i).StageEnd = 1
        Next
    End Sub

    Private Sub AddTriangle(ByRef n As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        n += 1
        Elements(n).Initialize()
        Elements(n).Nodes(1) = a : Elements(n).Nodes(2) = b : Elements(n).Nodes(3) = c
        Elements(n).MaterialType = 1 : Elements(n).RegionType = 1 : Elements(n).Name = n
    End Sub

    Private Sub AddFixedNode(ByVal n As Integer, ByVal dx As String, ByVal dy As String)
        ReDim Preserve FixedNodes(UBound(FixedNodes) + 1)
        With FixedNodes(UBound(FixedNodes))
            .Name = n : .DX = dx : .DY = dy : .StageStart = 1 : .StageEnd = 1
        End With
    End Sub

    ''' <summary>The modal path applies only fixed nodes and springs: the prescribed base becomes fixed nodes.</summary>
    Public Sub UseFixedNodes()
        For i As Integer = 1 To UBound(Prescribed)
            AddFixedNode(Prescribed(i).Name, ResourceToken(19805), ResourceToken(19805))
        Next
        ReDim Prescribed(0)
    End Sub

    ''' <summary>One embedded bolt (the model type BuildSegments compares, token of GetString(19648)) across the block.</summary>
    Public Sub UseBolt()
        ReDim BeamMaterials(1)
        BeamMaterials(1).YoungModulus = 200000000.0 : BeamMaterials(1).area = 0.001 : BeamMaterials(1).Number = 1
        ReDim Bolts(1)
        Bolts(1).Initialize()
        Bolts(1).ModelType = ResourceToken(19648) : Bolts(1).MaterialType = 1 : Bolts(1).Stage = 1 : Bolts(1).Name = 1
        Bolts(1).XValues(1) = 0.5 : Bolts(1).YValues(1) = 1.5 : Bolts(1).XValues(2) = 3.5 : Bolts(1).YValues(2) = 0.5
    End Sub

    ''' <summary>Adds a stage 1 geosynthetic from node n1 to node n2, with a beam material of its own.</summary>
    Public Sub AddGeosynthetic(ByVal n1 As Integer, ByVal n2 As Integer, ByVal behaviour As String, ByVal yieldStrength As Double)
        Dim g As Integer = UBound(Geosynthetics) + 1, m As Integer = UBound(BeamMaterials) + 1
        ReDim Preserve Geosynthetics(g) : ReDim Preserve BeamMaterials(m)
        Geosynthetics(g).Initialize()
        With Geosynthetics(g)
            .Nodes(1) = n1 : .Nodes(2) = n2 : .MaterialType = m : .Name = g : .Stage = 1 : .Behaviour = behaviour
        End With
        With BeamMaterials(m)
            .YoungModulus = 1000000 : .area = 0.001 : .YieldStrength = yieldStrength : .Number = m
        End With
    End Sub

    ''' <summary>The steady-state runs: permeable soil, a water table from 1.5 m at the left to 1 m at
    ''' the right, and fixed heads of 1.8 m on the left side and 0.6 m on the right side.</summary>
    Public Sub UseWaterTable()
        ReDim HydraulicMaterials(1)
        HydraulicMaterials(1).Permeability_X = 0.0001 : HydraulicMaterials(1).Permeability_Y = 0.0001 : HydraulicMaterials(1).Number = 1
        ReDim GWT(2)
        For i As Integer = 1 To 2
            GWT(i).Name = i : GWT(i).XCoordinate = Width * (i - 1) : GWT(i).YCoordinate = 2 - 0.5 * i
            GWT(i).StageStart = 1 : GWT(i).StageEnd = 1
        Next
        ReDim FixedPotentials(0)
        For n As Integer = 1 To UBound(Nodes)
            If Nodes(n).XCoordinate = 0 OrElse Nodes(n).XCoordinate = Width Then
                ReDim Preserve FixedPotentials(UBound(FixedPotentials) + 1)
                With FixedPotentials(UBound(FixedPotentials))
                    .Name = n : .Val_Renamed = If(Nodes(n).XCoordinate = 0, 1.8, 0.6) : .StageStart = 1 : .StageEnd = 1
                End With
            End If
        Next
    End Sub

    ''' <summary>
    ''' Meshes the block's rectangle as the application does, with Triangulator.GenerateMesh (mode 1, one
    ''' outer loop, about 40 triangles, hflag on): the loop runs counter-clockwise through the boundary
    ''' nodes of the grid, which keep their coordinates, so supports and loads move to their new node
    ''' numbers; nodes added on the base and sides get supports. Nodes and Elements become the generated
    ''' 3-node triangles; Renumber renumbers them.
    ''' </summary>
    Public Sub MeshRegion()
        Dim coords(2, 5000) As Double, tri(3, 8000) As Integer, markers(8000) As Integer, regions(350) As Integer
        Dim ring = Enumerable.Range(1, UBound(Nodes)).Where(Function(n) Nodes(n).XCoordinate Mod Width = 0 OrElse Nodes(n).YCoordinate Mod Height = 0).
            OrderBy(Function(n) Math.Atan2(Nodes(n).YCoordinate - Height / 2, Nodes(n).XCoordinate - Width / 2)).ToArray()
        Dim count As Integer = ring.Length, elementCount, polygonCount As Integer, sizes() As Integer = {0, count}, newOf(UBound(Nodes)) As Integer
        For k As Integer = 1 To count
            coords(1, k) = Nodes(ring(k - 1)).XCoordinate : coords(2, k) = Nodes(ring(k - 1)).YCoordinate : newOf(ring(k - 1)) = k
        Next
        Call New Triangulator().GenerateMesh(count, coords, elementCount, tri, 1.0, 30.0, 20.0, 0.5, 1.5, 50, 40, 1, sizes, markers, markers, 1, markers, regions, polygonCount)
        ReDim Nodes(count)
        For n As Integer = 1 To count
            Nodes(n).XCoordinate = coords(1, n) : Nodes(n).YCoordinate = coords(2, n) : Nodes(n).Name = n
        Next
        ReDim Elements(elementCount)
        Dim e As Integer = 0
        While e < elementCount
            AddTriangle(e, tri(1, e + 1), tri(2, e + 1), tri(3, e + 1))
        End While
        For i As Integer = 1 To UBound(Prescribed) : Prescribed(i).Name = newOf(Prescribed(i).Name) : Next
        For i As Integer = 1 To UBound(FixedNodes) : FixedNodes(i).Name = newOf(FixedNodes(i).Name) : Next
        ' The top load (its total kept) is spread over every top node by its tributary length.
        Dim total As Double = Loads.Sum(Function(l) l.YCoordinate)
        Dim top = Enumerable.Range(1, count).Where(Function(n) Nodes(n).YCoordinate = Height).OrderBy(Function(n) Nodes(n).XCoordinate).ToArray()
        ReDim Loads(top.Length)
        For i As Integer = 1 To top.Length
            Dim left As Double = Nodes(top(Math.Max(i - 2, 0))).XCoordinate, right As Double = Nodes(top(Math.Min(i, top.Length - 1))).XCoordinate
            Loads(i).Name = top(i - 1) : Loads(i).YCoordinate = total * (right - left) / 2 / Width
            Loads(i).StageStart = 1 : Loads(i).StageEnd = 1
        Next
        ' Nodes added on the base and on the sides get the supports of the grid's nodes there.
        For n As Integer = ring.Length + 1 To count
            If Nodes(n).YCoordinate = 0 Then
                ReDim Preserve Prescribed(UBound(Prescribed) + 1)
                With Prescribed(UBound(Prescribed))
                    .Name = n : .X = "0" : .Y = "0" : .StageStart = 1 : .StageEnd = 1
                End With
            ElseIf Nodes(n).XCoordinate Mod Width = 0 Then
                AddFixedNode(n, ResourceToken(19805), "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Renumbers the mesh as the application does: stores it in Module_VariabiliPubbliche (d, cy,
    ''' cz), calls TriangulationDriver.Triangulate and takes back cy and cz, and LSB from e = half
    ''' band + 1 in nodes. Supports and loads follow their nodes, found again by their coordinates.
    ''' </summary>
    Public Sub Renumber()
        Dim old() As Node_Type = CType(Nodes.Clone(), Node_Type())
        Module_VariabiliPubbliche.d = ElementType
        Module_VariabiliPubbliche.cy = Nodes
        Module_VariabiliPubbliche.cz = Elements
        TriangulationDriver.Triangulate()
        Nodes = Module_VariabiliPubbliche.cy
        Elements = Module_VariabiliPubbliche.cz
        ' The dense band solver (SolutionType 1) counts its band in equations, two per node.
        LSB = 2 * Module_VariabiliPubbliche.e
        Dim newOf(UBound(old)) As Integer
        For n As Integer = 1 To UBound(old)
            For i As Integer = 1 To UBound(Nodes)
                If Nodes(i).XCoordinate = old(n).XCoordinate AndAlso Nodes(i).YCoordinate = old(n).YCoordinate Then newOf(n) = i
            Next
        Next
        For i As Integer = 1 To UBound(Prescribed) : Prescribed(i).Name = newOf(Prescribed(i).Name) : Next
        For i As Integer = 1 To UBound(FixedNodes) : FixedNodes(i).Name = newOf(FixedNodes(i).Name) : Next
        For i As Integer = 1 To UBound(Loads) : Loads(i).Name = newOf(Loads(i).Name) : Next
    End Sub

    ''' <summary>The half band width of the mesh: the largest difference of two node numbers in one element.</summary>
    Public Function HalfBand(ByVal elements() As Element_Type) As Integer
        Dim band As Integer
        For el As Integer = 1 To UBound(elements)
            Dim nodesOf = elements(el).Nodes.Skip(1).Where(Function(n) n > 0)
            band = Math.Max(band, nodesOf.Max() - nodesOf.Min())
        Next
        Return band
    End Function

    ''' <summary>
    ''' The time-history analyses: one record of two cycles of a 5 Hz cosine at 0.1 g after 0.05 s
    ''' of rest (DTIM 0.01 s, 61 steps), driving the base horizontally through the penalty mass
    ''' (SeismicInput 2) while it is fixed vertically; the top middle node is monitored; Rayleigh
    ''' damping of the material (Prop rows 9, 10) or from its damping ratio at the first frequency,
    ''' and the G/Gmax and damping curves for the equivalent-linear runs.
    ''' </summary>
    Public Sub UseEarthquake()
        Dim record(60) As Single
        For k As Integer = 5 To 44
            record(k) = CSng(0.981 * Math.Cos(2 * Math.PI * 5 * 0.01 * (k - 5)))
        Next
        Earthquakes = 1 : SeismicInput = 2 : DampingMethod = ResourceToken(18871)
        DTIM = {0, 0.01} : nStep = {0, 61} : PGATime = {0, 0.6F}
        GroundAccelerations = New List(Of Single()) From {Nothing, record}
        MonitorisedNodes = {0, CShort(NodeAt(Width / 2, Height))}
        ReDim PrescribedAccelerations(0)
        For i As Integer = 1 To UBound(Prescribed)
            AddFixedNode(Prescribed(i).Name, "", ResourceToken(19805))
            ReDim Preserve PrescribedAccelerations(i)
            PrescribedAccelerations(i).Name = Prescribed(i).Name : PrescribedAccelerations(i).StageStart = 1
            PrescribedAccelerations(i).StageEnd = 1 : PrescribedAccelerations(i).TributaryLength = Width / Columns
        Next
        ReDim Prescribed(0)
        Prop(9, 1) = 1.5 : Prop(10, 1) = 0.001
        Materials(1).GMax = 30000 / 2.6 : Materials(1).DampingRatio = 0.02
        ReDim StrengthMaterials(1)
        GOverGmax = New Double(,) {{0, 0, 0, 0, 0}, {4, 1, 0.8, 0.4, 0.1}}
        DampingCurve = New Double(,) {{0, 0, 0, 0, 0}, {0, 2, 5, 12, 20}}
        StrainCurve = New Double(,) {{0, 0, 0, 0, 0}, {0, 0.00001, 0.0001, 0.001, 0.01}}
    End Sub

    ''' <summary>The dynamic analysis adds a horizontal load of 10 kN at the second top node, following the record.</summary>
    Public Sub UseDynamicLoads()
        ReDim DynamicLoads(1)
        DynamicLoads(1).Name = NodeAt(Width / Columns, Height) : DynamicLoads(1).XCoordinate = 10
        DynamicLoads(1).StageStart = 1 : DynamicLoads(1).StageEnd = 1
    End Sub

    ''' <summary>
    ''' Nonlinear analyses: the soil gets strength (undrained 25, c 10, phi 20) with the failure
    ''' criterion token the chosen solver compares (von Mises for bearing capacity, Mohr-Coulomb
    ''' otherwise), supports as fixed nodes, 5 increments of 1/5 of the load (or safety factors 1
    ''' to 1.8 reducing c and phi); the staged run adds stage 2, which excavates the top right
    ''' quarter (region 2) and loads the top again.
    ''' </summary>
    Public Sub UseStrengthMaterial(ByVal analysis As Solver.TipiAnalisi)
        Dim vonMises As Boolean = analysis = Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity
        ReDim StrengthMaterials(1)
        StrengthMaterials(1).Number = 1
        If WaterStrategy = 1 Then
            StrengthMaterials(1).FailureCriteria = ResourceToken(If(vonMises, 20464, 20456))
        ElseIf analysis = Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability Then
            StrengthMaterials(1).FailureCriteria = ResourceToken(18786)
        Else
            StrengthMaterials(1).FailureCriteria = ResourceToken(If(vonMises, 20244, 20255))
        End If
        Prop(5, 1) = 25 : Prop(6, 1) = 10 : Prop(7, 1) = 20
        NoIncrements = 5 : LoadIncrement = 5 : PhiCReduction = 1
        UseFixedNodes()
        If analysis <> Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction Then Return
        AddSecondStage()
        Stages(2).Region(2) = ResourceToken(19606)
        NoRegions = 2
        For i As Integer = 1 To UBound(Elements)
            Dim corners = Elements(i).Nodes.Skip(1).Take(3)
            If corners.Average(Function(n) Nodes(n).XCoordinate) > Width / 2 AndAlso corners.Average(Function(n) Nodes(n).YCoordinate) > Height / 2 Then Elements(i).RegionType = 2
        Next
    End Sub

    ''' <summary>
    ''' Replaces the top loads of the grid (Build) with one rising from 0 to 30 kN/m along the top
    ''' edge of element 10, node 12 to node 11 (1 m), whose region the token regionState marks; or,
    ''' with asNodalLoads, with its consistent nodal loads: 5 kN at node 12 and 10 kN at node 11.
    ''' </summary>
    Public Sub UseTopEdgeLoad(ByVal regionState As String, ByVal asNodalLoads As Boolean)
        Materials(1).Thickness = 1 : Stages(1).Region(1) = regionState
        ReDim DistributedLoads(If(asNodalLoads, 0, 1)), Loads(If(asNodalLoads, 2, 0))
        If asNodalLoads Then
            Loads(1).Name = 12 : Loads(1).YCoordinate = -5 : Loads(2).Name = 11 : Loads(2).YCoordinate = -10
            For i As Integer = 1 To 2 : Loads(i).StageStart = 1 : Loads(i).StageEnd = 1 : Next
        Else
            DistributedLoads(1).Name = 10 : DistributedLoads(1).NODE1 = 12 : DistributedLoads(1).NODE2 = 11
            DistributedLoads(1).StartLoad = 0 : DistributedLoads(1).EndLoad = 30
            DistributedLoads(1).StageStart = 1 : DistributedLoads(1).StageEnd = 1
        End If
    End Sub

    ''' <summary>Gives every second element a second material, as stiff and heavy as the first, with the given
    ''' failure criterion and strength (undrained and c).</summary>
    Public Sub UseSecondMaterial(ByVal criterion As String, ByVal strength As Single)
        ReDim Preserve Materials(2) : ReDim Preserve StrengthMaterials(2) : ReDim Preserve Prop(15, 2)
        Materials(2) = Materials(1) : Materials(2).Number = 2
        StrengthMaterials(2).Number = 2 : StrengthMaterials(2).FailureCriteria = criterion
        For k As Integer = 1 To 15 : Prop(k, 2) = Prop(k, 1) : Next
        Prop(5, 2) = strength : Prop(6, 2) = strength
        For i As Integer = 2 To UBound(Elements) Step 2 : Elements(i).MaterialType = 2 : Next
    End Sub

    ''' <summary>Adds stage 2, in which the supports and loads stay.</summary>
    Public Sub AddSecondStage()
        ReDim Preserve Stages(2) : ReDim Preserve GravitationalLoads(2) : ReDim Preserve SeismicStages(2)
        Stages(2).Initialize() : GravitationalLoads(2).Initialize()
        Stages(2).Name = 2 : GravitationalLoads(2).Name = 2 : SeismicStages(2).Name = 2
        For i As Integer = 1 To UBound(Prescribed) : Prescribed(i).StageEnd = 2 : Next
        For i As Integer = 1 To UBound(FixedNodes) : FixedNodes(i).StageEnd = 2 : Next
        For i As Integer = 1 To UBound(Loads) : Loads(i).StageEnd = 2 : Next
    End Sub

    ''' <summary>The number of the node at (x, y), whether or not the mesh was renumbered.</summary>
    Public Function NodeAt(ByVal x As Double, ByVal y As Double) As Integer
        Return Array.FindIndex(Nodes, Function(n) n.XCoordinate = x AndAlso n.YCoordinate = y)
    End Function

    ''' <summary>Hands the whole model to Solver.</summary>
    Public Function CreateSolver(ByVal analysis As Solver.TipiAnalisi) As Solver
        Return New Solver(analysis, Nodes, Elements, Materials, HydraulicMaterials, StrengthMaterials, BeamMaterials,
            Stages, Geosynthetics, Bolts, LinerNodes, LinerElements, FixedNodes, FixedPotentials, Prescribed, Springs,
            SeismicStages, Loads, DistributedLoads, GravitationalLoads, SinkLoads, GWT, Prop,
            NoRegions:=NoRegions, LSB:=LSB, ElementType:=ElementType, GeoStaticStress:=0, SolutionType:=SolutionType, Stare:=Stare,
            GravityLoads:=GravityLoads, SteadyState:=False, Penalty_Seepage:=1.0E+20, Air_Type:=0, PorePressureEffect:=PorePressureEffect,
            ResetDisplacementsToZero:=False, PseudoHorizontalAccelerationFactor:=0, PseudoVerticalAccelerationFactor:=0,
            SeismicForceEvaluation:=0, NMODES:=3, SeismicModalShape:=1, AverageInterfaces:=0, WaterStrategy:=WaterStrategy,
            WaterInfluence:=WaterInfluence, PHI_C_REDUCTION:=PhiCReduction, LoadIncrement:=LoadIncrement, MaxIter:=MaxIter, Tol:=Tol, NoIncrements:=NoIncrements,
            InitFos:=1, AdjustLoadFactor:=False, ItersD:=10, UpdateStiffness:=1, MohrCoulomb_ReturnAlgorithm:=1,
            VonMisses_ReturnAlgorithm:=1, YieldSurfaceReturnErrorTolerance:=0.0001, MaxPlasticIterations:=50, StageStart:=1,
            GWTAnalysis:=False, UnitWeightPoreWater:=9.81, noIteration_FreeSurface:=10, InsertReactions:=False,
            PenaltyMass:=1.0E+20, SeismicInput:=SeismicInput, MaterialBedRock:=1, Number_OF_EARTHQUAKES:=Earthquakes,
            RigidBodyDisplacements:=False, RelativeDisplacements:=False, MODEL_MASS_TYPE:=MassType, UpdateFrequency:=False,
            MAXITERATIONS_ELA:=5, TOLERANCE_ELA:=0.05, ReducingFactor_ELA:=0.65, DampingMethod:=DampingMethod, nDamping:=2,
            ETOL:=0.000001, MAX_ITER:=100, Beta_W:=0.25, Gamma_W:=0.5, THETA:=1, fk:=0, fm:=0, DTIM:=DTIM, nStep:=nStep,
            SeismicTypeAnalysis:=1, PGATime:=PGATime, GroundAccelerations:=GroundAccelerations, G_su_Gmax:=GOverGmax,
            Dynamic_DampingRatio:=DampingCurve, Dynamic_EffectiveShearStrain:=StrainCurve,
            G_PrescribedAccelerations:=PrescribedAccelerations, G_AbsorbentBoundaries:=New AbsorbentBoundary_Type(0) {},
            G_DynamicLoads:=DynamicLoads, MonitorisedNodes:=MonitorisedNodes, SpectrumType:=ESpectrumType.Ec8,
            frm_ModalAnalysis_Combo1_Text:=ModalCombo, F0spectrum:=2.5, SoilFactor:=1, TBSpectrum:=0.15, TCSpectrum:=0.4,
            TDSpectrum:=2, ViscousDampingFactor:=1, DesignAG:=0.25, backup_Frm_GroundWaterTable_VSFlexGrid2:=BackupGroundWaterTable)
    End Function
End Module
