Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

Public Class NonlinearTests
    ''' <summary>
    ''' Runs the example's nonlinear model and checks ResultGrid18: five rows, each with the
    ''' solver's converged token, the last one's largest displacement equal to the largest of the
    ''' last stage in the displacement grid.
    ''' </summary>
    Private Shared Function RunNonlinear(ByVal analysis As Solver.TipiAnalisi, ByVal waterStrategy As Short, ByVal converged As String) As Double(,)
        ExampleModel.WaterStrategy = waterStrategy
        ExampleModel.UseStrengthMaterial(analysis)
        Dim r = Run(analysis)
        Dim g = r.Frm_NonlinearRepot_VSFlexGrid1
        Dim d = r.Frm_Displacements_VSFlexGrid1
        Dim last As Integer = 2 * (UBound(ExampleModel.Stages) - 1)
        Dim largest As Double = 0
        Assert.Equal(5, UBound(g, 1))
        For i As Integer = 1 To 5
            Assert.Equal(converged, CStr(g(i, 3)))
        Next
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            largest = Math.Max(largest, Math.Max(Math.Abs(d(n + 1, last + 1)), Math.Abs(d(n + 1, last + 2))))
        Next
        Assert.Equal(largest, CDbl(g(5, 2)), 0.00001)
        Return d
    End Function

    ''' <summary>Top left corner settlement after the last stage over the LinearAnalysis one.</summary>
    Private Shared Function ToLinear(ByVal d(,) As Double) As Double
        Dim c As Integer = 2 * UBound(ExampleModel.Stages)
        ExampleModel.SolutionType = 2
        Return d(12, c) / Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1(12, c)
    End Function

    ''' <summary>
    ''' Top right corner settlement of the analysis when every second element is of a second
    ''' material with the given failure criterion and strength.
    ''' </summary>
    Private Shared Function WithSecondMaterial(ByVal analysis As Solver.TipiAnalisi, ByVal waterStrategy As Short, ByVal criterion As String, ByVal strength As Single) As Double
        ExampleModel.Build()
        ExampleModel.WaterStrategy = waterStrategy
        ExampleModel.UseStrengthMaterial(analysis)
        ExampleModel.UseSecondMaterial(criterion, strength)
        Return Run(analysis).Frm_Displacements_VSFlexGrid1(16, 2)
    End Function

    ''' <summary>
    ''' Runs analysis twice with members that yield (behaviour token): geosynthetics 7-13 (yield
    ''' 0.1), 14-9 and 8-14 (yield 0.3) and, withBolt, the example's embedded bolt (yield 1). The
    ''' second run lists the geosynthetics the other way round and defines every member from its
    ''' other end. Returns the largest change of a displacement (cm) between the two runs.
    ''' </summary>
    Private Shared Function ReversingMembersChanges(ByVal analysis As Solver.TipiAnalisi, ByVal waterStrategy As Short, ByVal behaviour As String, ByVal withBolt As Boolean) As Double
        Dim runs As New List(Of Double(,))
        For Each reversed As Boolean In {False, True}
            ExampleModel.Build()
            ExampleModel.WaterStrategy = waterStrategy
            ExampleModel.UseStrengthMaterial(analysis)
            If withBolt Then
                ExampleModel.UseBolt()
                ExampleModel.BeamMaterials(1).YieldStrength = 1 : ExampleModel.Bolts(1).Behaviour = behaviour
                If reversed Then ExampleModel.Bolts(1).XValues = {0, 3.5, 0.5} : ExampleModel.Bolts(1).YValues = {0, 0.5, 1.5}
            End If
            If reversed Then
                ExampleModel.AddGeosynthetic(14, 8, behaviour, 0.3) : ExampleModel.AddGeosynthetic(9, 14, behaviour, 0.3) : ExampleModel.AddGeosynthetic(13, 7, behaviour, 0.1)
            Else
                ExampleModel.AddGeosynthetic(7, 13, behaviour, 0.1) : ExampleModel.AddGeosynthetic(14, 9, behaviour, 0.3) : ExampleModel.AddGeosynthetic(8, 14, behaviour, 0.3)
            End If
            runs.Add(Run(analysis).Frm_Displacements_VSFlexGrid1)
        Next
        Return runs(0).Cast(Of Double).Zip(runs(1).Cast(Of Double), Function(a, b) Math.Abs(a - b)).Max()
    End Function

    ''' <summary>The status of the last safety factor of stage 2 (StageStart 2) with the example's embedded bolt.</summary>
    Private Shared Function SlopeStabilityOfStage2WithABolt(ByVal waterStrategy As Short) As String
        ExampleModel.Build()
        ExampleModel.WaterStrategy = waterStrategy
        ExampleModel.UseStrengthMaterial(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability)
        ExampleModel.AddSecondStage()
        ExampleModel.UseBolt()
        Dim s As Solver = ExampleModel.CreateSolver(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability)
        ConfigState.StageStart = 2
        s.Calcola(CancellationToken.None)
        Return CStr(s.GeneraRisultati().Frm_NonlinearRepot_VSFlexGrid1(5, 3))
    End Function

    ''' <summary>
    ''' The status of the last step of analysis when a geosynthetic of stage 2 (8-14) is listed
    ''' before one of stage 1 (7-13) that yields.
    ''' </summary>
    Private Shared Function LastStatusWithAStage2GeosyntheticFirst(ByVal analysis As Solver.TipiAnalisi, ByVal waterStrategy As Short, ByVal behaviour As String) As String
        ExampleModel.Build()
        ExampleModel.WaterStrategy = waterStrategy
        ExampleModel.UseStrengthMaterial(analysis)
        If analysis <> Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction Then ExampleModel.AddSecondStage()
        ExampleModel.AddGeosynthetic(8, 14, behaviour, 0.3) : ExampleModel.AddGeosynthetic(7, 13, behaviour, 0.1)
        ExampleModel.Geosynthetics(1).Stage = 2
        Return CStr(Run(analysis).Frm_NonlinearRepot_VSFlexGrid1(5, 3))
    End Function

    <Fact>
    Public Sub PureShearStillGetsTheFlowMatricesThatDoNotDependOnMeanStress()
        Dim stress() As Double = {0, 0, 0, 5, 0}
        Dim m1(4, 4), m2(4, 4), m3(4, 4) As Double
        ElementSolver.BuildInvariantMatrices(stress, m1, m2, m3)
        Assert.Equal(2.0, m2(3, 3))
        Assert.Equal(-10 / 3, m3(3, 4), 12)
    End Sub

    <Fact>
    Public Sub BearingCapacityWaterStrategy1YieldsUnderFullLoad()
        ExampleModel.Build()
        Assert.True(ToLinear(RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 1, "#20109")) > 1.3)
        ' A second material without a failure criterion stays elastic, like one that never yields.
        Assert.Equal(WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 1, ExampleModel.ResourceToken(20464), 1.0E+9),
                     WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 1, Nothing, 0), 9)
        Assert.Equal(0.0, ReversingMembersChanges(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 1, ExampleModel.ResourceToken(20373), False), 6)
    End Sub

    <Fact>
    Public Sub BearingCapacityWaterStrategy2YieldsUnderFullLoad()
        ExampleModel.Build()
        Assert.True(ToLinear(RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 2, "#19814")) > 1.3)
        AssertEdgeLoadActsAsItsNodalLoads(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, ExampleModel.ResourceToken(20433), 6)
        ' A nonlinear embedded bolt far weaker than the force it takes yields.
        ExampleModel.UseBolt()
        ExampleModel.Bolts(1).Behaviour = ExampleModel.ResourceToken(20236) : ExampleModel.BeamMaterials(1).YieldStrength = 1
        Assert.Contains(Run(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity).G_BoltSegments, Function(g) g.Yielded)
        ' A second material without a failure criterion stays elastic, like one that never yields.
        Assert.Equal(WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 2, ExampleModel.ResourceToken(20244), 1.0E+9),
                     WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 2, Nothing, 0), 9)
        Assert.Equal(0.0, ReversingMembersChanges(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity, 2, ExampleModel.ResourceToken(20236), True), 6)
    End Sub

    <Fact>
    Public Sub SlopeStabilityWaterStrategy1ReducesStrength()
        ExampleModel.Build()
        Assert.True(ToLinear(RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 1, "#20109")) > 1.1)
        ' Rounding alone moves this run by about 1E-5 cm.
        Assert.Equal(0.0, ReversingMembersChanges(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 1, ExampleModel.ResourceToken(20373), False), 4)
        Assert.Equal("#20109", SlopeStabilityOfStage2WithABolt(1))
    End Sub

    <Fact>
    Public Sub SlopeStabilityWaterStrategy2ReducesStrength()
        ExampleModel.Build()
        Assert.True(ToLinear(RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 2, "#18940")) > 1.1)
        ' A second material without a failure criterion stays elastic, like one that never yields.
        Assert.Equal(WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 2, ExampleModel.ResourceToken(18807), 1.0E+9),
                     WithSecondMaterial(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 2, Nothing, 0), 9)
        Assert.Equal("#18940", SlopeStabilityOfStage2WithABolt(2))
    End Sub

    <Fact>
    Public Sub StagedConstructionWaterStrategy1ExcavatesInStage2()
        ExampleModel.Build()
        Dim d = RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction, 1, "#20109")
        ' Node 15 goes with the excavated region: stage 2 leaves it where stage 1 did.
        Assert.Equal(d(16, 2), d(16, 4))
        Assert.True(ToLinear(d) > 1.05)
        Assert.Equal("#20109", LastStatusWithAStage2GeosyntheticFirst(Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction, 1, ExampleModel.ResourceToken(20373)))
    End Sub

    <Fact>
    Public Sub StagedConstructionWaterStrategy2ExcavatesInStage2()
        ExampleModel.Build()
        Dim d = RunNonlinear(Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction, 2, "#19814")
        Assert.Equal(d(16, 2), d(16, 4))
        Assert.True(ToLinear(d) > 1.05)
        Assert.Equal("#19814", LastStatusWithAStage2GeosyntheticFirst(Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction, 2, ExampleModel.ResourceToken(20236)))
    End Sub

    <Fact>
    Public Sub BearingCapacityCarriesAPrescribedVerticalDisplacement()
        ExampleModel.Build()
        ExampleModel.WaterStrategy = 2
        ExampleModel.UseStrengthMaterial(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity)
        ReDim ExampleModel.Prescribed(1)
        With ExampleModel.Prescribed(1)
            .Name = 13 : .X = ExampleModel.ResourceToken(19983) : .Y = "-0.002" : .StageStart = 1 : .StageEnd = 1
        End With
        Dim d = Run(Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity).Frm_Displacements_VSFlexGrid1
        ' Prescribed values are not scaled, so each of the 5 increments moves the node by 0.2 cm.
        Assert.Equal(-1.0, d(14, 2), 4)
    End Sub

    <Fact>
    Public Sub SlopeStabilityWithoutTangentRebuildKeepsItsFactorWithASpring()
        ExampleModel.Build()
        ExampleModel.WaterStrategy = 1
        ExampleModel.UseStrengthMaterial(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability)
        ReDim ExampleModel.Springs(1)
        With ExampleModel.Springs(1)
            .Name = 13 : .YCoordinate = 1000 : .StageStart = 1 : .StageEnd = 1
        End With
        Dim s As Solver = ExampleModel.CreateSolver(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability)
        ConfigState.UpdateStiffness = 0
        s.Calcola(CancellationToken.None)
        Assert.Equal("#20109", CStr(s.GeneraRisultati().Frm_NonlinearRepot_VSFlexGrid1(1, 3)))
    End Sub

    <Fact>
    Public Sub SlopeStabilityWaterStrategy2RunsWithAGeosynthetic()
        ExampleModel.Build()
        ExampleModel.WaterStrategy = 2
        ExampleModel.UseStrengthMaterial(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability)
        ReDim ExampleModel.Geosynthetics(1) : ReDim ExampleModel.BeamMaterials(1)
        ExampleModel.Geosynthetics(1).Initialize()
        With ExampleModel.Geosynthetics(1)
            .Nodes(1) = 6 : .Nodes(2) = 7 : .MaterialType = 1 : .Name = 1 : .Stage = 1
        End With
        With ExampleModel.BeamMaterials(1)
            .YoungModulus = 1000000 : .area = 0.001 : .YieldStrength = 1000 : .Number = 1
        End With
        Assert.Equal("#18940", CStr(Run(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability).Frm_NonlinearRepot_VSFlexGrid1(5, 3)))
        ' This run compares the behaviour with "Non Linear" itself, not with a hidden string.
        Assert.Equal(0.0, ReversingMembersChanges(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 2, "Non Linear", True), 6)
        Assert.Equal("#18940", LastStatusWithAStage2GeosyntheticFirst(Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability, 2, "Non Linear"))
    End Sub
End Class
