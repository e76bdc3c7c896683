Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

Public Class SteadyStateTests
    <Fact>
    Public Sub OnlyGWTIsHydrostaticAndALinearAnalysisTakesItsPressures()
        ExampleModel.Build()
        ExampleModel.UseWaterTable()
        Dim u = Run(Solver.TipiAnalisi.SteadyStateAnalisys_OnlyGWT).Frm_GroundWaterTable_VSFlexGrid2
        ' The table runs from 1.5 m at x = 0 to 1 m at x = 4; row node + 1, column stage 1.
        Assert.Equal(9.81 * 1.5, CDbl(u(2, 1)), 6)
        Assert.Equal(9.81 * 0.25, CDbl(u(9, 1)), 6)
        Assert.Equal(0, CDbl(u(14, 1)), 6)
        ' Only the skyline solver (SolutionType 2, the default) reads pore pressures.
        Dim dry = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1
        ExampleModel.BackupGroundWaterTable = u
        ExampleModel.PorePressureEffect = True
        ExampleModel.WaterStrategy = 1
        Dim wet = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1
        Assert.True(Math.Abs(wet(16, 2) - dry(16, 2)) > 0.01)
    End Sub

    <Fact>
    Public Sub PartialFlowsLinearlyBetweenTheTwoFixedHeads()
        ExampleModel.Build()
        ExampleModel.UseWaterTable()
        Dim w = Run(Solver.TipiAnalisi.SteadyStateAnalysisPartial).Frm_Displacements_VSFlexGrid2
        ' Heads 1.8 m at x = 0 and 0.6 m at x = 4 through a uniform block: h = 1.8 - 0.3 x.
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            Assert.Equal(1.8 - 0.3 * ExampleModel.Nodes(n).XCoordinate, CDbl(w(n + 1, 1)), 6)
            Assert.Equal(9.81 * (CDbl(w(n + 1, 1)) - ExampleModel.Nodes(n).YCoordinate), CDbl(w(n + 1, 3)), 6)
        Next
    End Sub

    <Fact>
    Public Sub FullHasNoPressureAboveTheFreeSurface()
        ExampleModel.Build()
        ExampleModel.UseWaterTable()
        Dim w = Run(Solver.TipiAnalisi.SteadyStateAnalysisFull).Frm_Displacements_VSFlexGrid2
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            Assert.InRange(CDbl(w(n + 1, 1)), 0.6 - 0.000001, 1.8 + 0.000001)
            Assert.True(CDbl(w(n + 1, 3)) >= 0)
        Next
        ' The top row lies above the free surface; below it the pressures stay positive.
        Assert.Equal(0, CDbl(w(14, 3)), 9)
        Assert.True(CDbl(w(9, 3)) > 0)
        ' The dry upper elements carry almost no flow, so the head there departs from the linear 1.5 m.
        Assert.True(CDbl(w(13, 1)) > 1.55)
        ' The four-component state: the strains take the stiffness's plane B, so no hoop strain.
        ExampleModel.Stare = 3
        Assert.Equal(0.0, CDbl(Run(Solver.TipiAnalisi.SteadyStateAnalysisFull).Frm_Strains_VSFlexGrid1(2, 4)))
    End Sub
End Class
