Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

Public Class SolverJobsTests
    Private Shared Function Eigenvalue(ByVal r As Solver.RisultatiAnalisi, ByVal mode As Integer) As Double
        Return CDbl(r.Frm_ModalShapes_VSFlexGrid1(UBound(ExampleModel.Nodes) + 3, 2 * mode))
    End Function

    <Fact>
    Public Sub ModalAnalysisGivesAscendingEigenvaluesThatAnEmbeddedBoltRaises()
        ExampleModel.Build()
        ExampleModel.UseFixedNodes()
        Dim plain = Run(Solver.TipiAnalisi.ModalAnalysis)
        Dim first As Double = Eigenvalue(plain, 1)
        Assert.True(first > 0)
        Assert.True(Eigenvalue(plain, 2) >= first)
        ' The base nodes are fixed: their mode shape is zero; the top moves.
        Assert.Equal(0.0, CDbl(plain.Frm_ModalShapes_VSFlexGrid1(1 + 2, 2)))
        Assert.NotEqual(0.0, CDbl(plain.Frm_ModalShapes_VSFlexGrid1(15 + 2, 2)))
        ExampleModel.UseBolt()
        Assert.True(Eigenvalue(Run(Solver.TipiAnalisi.ModalAnalysis), 1) > first)
    End Sub

    <Fact>
    Public Sub AnEmbeddedBoltIsCutIntoSegmentsThatCarryForceAndStiffenTheBlock()
        ExampleModel.Build()
        Dim plain = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_Displacements_VSFlexGrid1
        ExampleModel.UseBolt()
        Dim r = Run(Solver.TipiAnalisi.LinearAnalysis)
        Dim segments = r.G_BoltSegments
        Dim total As Double
        For i As Integer = 1 To UBound(segments)
            total += segments(i).lung
            Assert.Equal(Math.Sqrt((segments(i).X2Coordinate - segments(i).X1) ^ 2 + (segments(i).Y2Coordinate - segments(i).Y1) ^ 2), segments(i).lung, 9)
            Assert.NotEqual(0.0, CDbl(r.Frm_GaussSTresses_VSFlexGrid3(i + 1, 1)))
        Next
        ' The bolt from (0.5, 1.5) to (3.5, 0.5) crosses six of the triangles.
        Assert.Equal(6, UBound(segments))
        Assert.Equal(Math.Sqrt(10), total, 9)
        Assert.NotEqual(plain(8, 1), r.Frm_Displacements_VSFlexGrid1(8, 1), 6)
    End Sub

    <Fact>
    Public Sub ProgressEventsReachSubscribersAndACancelledTokenStopsTheRun()
        ExampleModel.Build()
        Dim s As Solver = ExampleModel.CreateSolver(Solver.TipiAnalisi.LinearAnalysis)
        Dim staticEvents, modalEvents As Integer
        AddHandler s.GetFrmAnalysis_EventManager.Label4_TextChanged_Event, Sub(sender, text) staticEvents += 1
        s.Calcola(CancellationToken.None)
        Assert.True(staticEvents > 0)

        ExampleModel.UseFixedNodes()
        s = ExampleModel.CreateSolver(Solver.TipiAnalisi.ModalAnalysis)
        AddHandler s.GetFrmAnalysisModal_EventManager.Label1_TextChanged_Event, Sub(sender, text) modalEvents += 1
        s.Calcola(CancellationToken.None)
        Assert.True(modalEvents > 0)

        Dim cancel As New CancellationTokenSource()
        Dim handler As FrmAnalysis_EventManager.ProgressBar4_ValChanged_EventEventHandler = Sub(sender, val) cancel.Cancel()
        ExampleModel.Build()
        s = ExampleModel.CreateSolver(Solver.TipiAnalisi.LinearAnalysis)
        AddHandler s.GetFrmAnalysis_EventManager.ProgressBar4_ValChanged_Event, handler
        Try
            Dim e = Assert.Throws(Of Exception)(Sub() s.Calcola(cancel.Token))
            Assert.Equal("Analysis interrupted by the user.", e.Message)
        Finally
            RemoveHandler s.GetFrmAnalysis_EventManager.ProgressBar4_ValChanged_Event, handler
        End Try
    End Sub
End Class
