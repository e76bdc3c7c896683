Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the example's model through Solver as the example does and returns the results.</summary>
Friend Module ExampleRuns
    Public Function Run(ByVal analysis As Solver.TipiAnalisi) As Solver.RisultatiAnalisi
        Dim s As Solver = ExampleModel.CreateSolver(analysis)
        s.Calcola(CancellationToken.None)
        Return s.GeneraRisultati()
    End Function

    ''' <summary>A load rising linearly along an edge (UseTopEdgeLoad) moves the block as its consistent nodal loads do.</summary>
    Public Sub AssertEdgeLoadActsAsItsNodalLoads(ByVal analysis As Solver.TipiAnalisi, ByVal regionState As String, ByVal digits As Integer)
        ExampleModel.UseTopEdgeLoad(regionState, False)
        Dim edge = Run(analysis).Frm_Displacements_VSFlexGrid1
        ExampleModel.UseTopEdgeLoad(regionState, True)
        Dim nodal = Run(analysis).Frm_Displacements_VSFlexGrid1
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            Assert.Equal(nodal(n + 1, 2), edge(n + 1, 2), digits)
        Next
    End Sub
End Module

Public Class LinearTests
    <Fact>
    Public Sub LinearAnalysisSettlesTheTopAndBothSolversAgree()
        ExampleModel.Build()
        Dim skyline = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1
        ' Top corner: 500 kN over 4 m on 2 m of soil with E = 30000 settles by about 0.8 cm.
        Assert.InRange(skyline(16, 2), -1.2, -0.6)
        Assert.Equal(0, skyline(2, 2), 6)
        ExampleModel.SolutionType = 1
        Dim band = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            Assert.Equal(skyline(n + 1, 2), band(n + 1, 2), 9)
        Next
        ExampleModel.SolutionType = 2
        AssertEdgeLoadActsAsItsNodalLoads(Solver.TipiAnalisi.LinearAnalysis, ExampleModel.ResourceToken(19817), 9)
    End Sub
End Class
