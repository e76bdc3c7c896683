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
    Public ElementType As Short = 1
    Public LSB As Integer
    Public Materials(1) As Material_Type
    Public HydraulicMaterials(0) As Hydraulic_Material_Type
    Public StrengthMaterials(0) As Strength_Material_Type
    Public BeamMaterials(0) As BeamMaterial_Type
    Public Stages(1) As Staged_Type
    Public Geosynthetics(0) As Geosynthetic_Element_Type
    Public Bolts(0) As Bolt_Element_Type
    Public LinerNodes(0) As NodeLiner_Type
    Public LinerElements(0) As Liner_Element_Type
    Public FixedNodes(0) As FixedNodes_Type
    Public FixedPotentials(0) As FixedPotentials_Type
    Public Prescribed(0) As PrescribedDisplacements_Type
    Public Springs(0) As Springs_Type
    Public SeismicStages(1) As Staged_Construction_Seismic
    Public Loads(0) As Loads_Type
    Public DistributedLoads(0) As Distributed_Loads_Type
    Public GravitationalLoads(1) As GravitationalLoads
    Public SinkLoads(0) As SinkLoads_Type
    Public GWT(0) As GWT_Type
    Public Prop(15, 1) As Single
    Public SolutionType As Short = 2
    Public GravityLoads As Boolean = False
    Public WaterStrategy As Short = 2
    Public MassType As Short = 2
    Public ModalCombo As String = ResourceToken(20257)
    Public NoIncrements As Short = 1
    Public MaxIter As Short = 50
    Public Tol As Single = 0.001
    Public BackupGroundWaterTable(,) As Object

    ''' <summary>The token the hidden-string stand-in returns for string N.</summary>
    Public Function ResourceToken(ByVal n As Integer) As String
        Return "#" & n
    End Function

    ''' <summary>Builds the default model: mesh, one soil material, supports and top loads.</summary>
    Public Sub Build()
        Dim i, j, n As Integer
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
        For i As Integer = 1 To UBound(Loads) : Loads(i).Name = newOf(Loads(i).Name) : Next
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

    ''' <summary>Hands the whole model to Solver.</summary>
    Public Function CreateSolver(ByVal analysis As Solver.TipiAnalisi) As Solver
        Dim noD(0) As Double, noI(0) As Integer, noS(0) As Single, noSh(0) As Short
        Return New Solver(analysis, Nodes, Elements, Materials, HydraulicMaterials, StrengthMaterials, BeamMaterials,
            Stages, Geosynthetics, Bolts, LinerNodes, LinerElements, FixedNodes, FixedPotentials, Prescribed, Springs,
            SeismicStages, Loads, DistributedLoads, GravitationalLoads, SinkLoads, GWT, Prop,
            NoRegions:=1, LSB:=LSB, ElementType:=ElementType, GeoStaticStress:=0, SolutionType:=SolutionType, Stare:=1,
            GravityLoads:=GravityLoads, SteadyState:=False, Penalty_Seepage:=1.0E+20, Air_Type:=0, PorePressureEffect:=False,
            ResetDisplacementsToZero:=False, PseudoHorizontalAccelerationFactor:=0, PseudoVerticalAccelerationFactor:=0,
            SeismicForceEvaluation:=0, NMODES:=3, SeismicModalShape:=1, AverageInterfaces:=0, WaterStrategy:=WaterStrategy,
            WaterInfluence:=1, PHI_C_REDUCTION:=0, LoadIncrement:=1, MaxIter:=MaxIter, Tol:=Tol, NoIncrements:=NoIncrements,
            InitFos:=1, AdjustLoadFactor:=False, ItersD:=10, UpdateStiffness:=1, MohrCoulomb_ReturnAlgorithm:=1,
            VonMisses_ReturnAlgorithm:=1, YieldSurfaceReturnErrorTolerance:=0.0001, MaxPlasticIterations:=50, StageStart:=1,
            GWTAnalysis:=False, UnitWeightPoreWater:=9.81, noIteration_FreeSurface:=10, InsertReactions:=False,
            PenaltyMass:=1.0E+20, SeismicInput:=1, MaterialBedRock:=1, Number_OF_EARTHQUAKES:=0,
            RigidBodyDisplacements:=False, RelativeDisplacements:=False, MODEL_MASS_TYPE:=MassType, UpdateFrequency:=False,
            MAXITERATIONS_ELA:=5, TOLERANCE_ELA:=0.05, ReducingFactor_ELA:=0.65, DampingMethod:="", nDamping:=2,
            ETOL:=0.000001, MAX_ITER:=100, Beta_W:=0.25, Gamma_W:=0.5, THETA:=1, fk:=0, fm:=0, DTIM:=noD, nStep:=noI,
            SeismicTypeAnalysis:=1, PGATime:=noS, GroundAccelerations:=New List(Of Single()), G_su_Gmax:=New Double(0, 0) {},
            Dynamic_DampingRatio:=New Double(0, 0) {}, Dynamic_EffectiveShearStrain:=New Double(0, 0) {},
            G_PrescribedAccelerations:=New PrescribedAccelerations_Type(0) {}, G_AbsorbentBoundaries:=New AbsorbentBoundary_Type(0) {},
            G_DynamicLoads:=New Loads_Type(0) {}, MonitorisedNodes:=noSh, SpectrumType:=ESpectrumType.Ec8,
            frm_ModalAnalysis_Combo1_Text:=ModalCombo, F0spectrum:=2.5, SoilFactor:=1, TBSpectrum:=0.15, TCSpectrum:=0.4,
            TDSpectrum:=2, ViscousDampingFactor:=1, DesignAG:=0.25, backup_Frm_GroundWaterTable_VSFlexGrid2:=BackupGroundWaterTable)
    End Function
End Module
