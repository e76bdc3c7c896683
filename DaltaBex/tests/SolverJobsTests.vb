Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

''' <summary>
''' Tests here share static state in ModelData, SolverState, ConfigState and ExampleModel, and test
''' parallelization is disabled for the assembly, so each test rebuilds or overwrites the state it
''' reads before running.
''' </summary>
Public Class SolverJobsTests
    Private Shared Function Eigenvalue(ByVal r As Solver.RisultatiAnalisi, ByVal mode As Integer) As Double
        ' Node n's mode shape sits in row n + 2, so row UBound(Nodes) + 3 is the first row past
        ' the last node, where the eigenvalues are read; mode m is read from column 2 * m, e.g.
        ' mode 1 from column 2 and mode 2 from column 4.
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
        ' The modal path takes the lumped mass whatever mass type the time integration uses.
        ExampleModel.MassType = 1
        Assert.Equal(first, Eigenvalue(Run(Solver.TipiAnalisi.ModalAnalysis), 1))
        ExampleModel.MassType = 2
        ExampleModel.UseBolt()
        Assert.True(Eigenvalue(Run(Solver.TipiAnalisi.ModalAnalysis), 1) > first)
        ' A bolt joining the first and the last triangle spans more equations than either of them.
        With ExampleModel.Bolts(1)
            .ModelType = ExampleModel.ResourceToken(18617) : .PlaneElement(1) = 1 : .PlaneElement(2) = UBound(ExampleModel.Elements)
            .XValues(1) = 0.6 : .YValues(1) = 0.1 : .XValues(2) = 3.4 : .YValues(2) = 1.9
        End With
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
            ' Each segment's stored length must match the distance between its own end points to 9
            ' digits.
            Assert.Equal(Math.Sqrt((segments(i).X2Coordinate - segments(i).X1) ^ 2 + (segments(i).Y2Coordinate - segments(i).Y1) ^ 2), segments(i).lung, 9)
            ' Segment i is read from row i + 1, because row 1 of this grid holds no segment.
            Assert.NotEqual(0.0, CDbl(r.Frm_GaussSTresses_VSFlexGrid3(i + 1, 1)))
        Next
        ' The bolt from (0.5, 1.5) to (3.5, 0.5) crosses six of the triangles.
        Assert.Equal(6, UBound(segments))
        ' The bolt runs 3 m across and 1 m down, so its length is Math.Sqrt(3 ^ 2 + 1 ^ 2) =
        ' Math.Sqrt(10), about 3.1623; the segment lengths add up to this only if the cuts leave
        ' no gap or overlap.
        Assert.Equal(Math.Sqrt(10), total, 9)
        ' The bolt stiffens the block, so this displacement must differ from the run without it.
        Assert.NotEqual(plain(8, 1), r.Frm_Displacements_VSFlexGrid1(8, 1), 6)

        ' A second stage loads the block again: the first stage's segment forces stay in its columns.
        ExampleModel.AddSecondStage()
        Dim forces = Run(Solver.TipiAnalisi.LinearAnalysis).Frm_GaussSTresses_VSFlexGrid3
        For i As Integer = 1 To UBound(segments)
            Assert.Equal(CDbl(r.Frm_GaussSTresses_VSFlexGrid3(i + 1, 1)), CDbl(forces(i + 1, 1)), 9)
            ' The later stage applies the load a second time, so its force column (7) holds twice
            ' the first stage's column (1) for every segment.
            Assert.Equal(2 * CDbl(forces(i + 1, 1)), CDbl(forces(i + 1, 7)), 9)
        Next
    End Sub

    ''' <summary>
    ''' Maps a bar matrix through the shape functions of the 8-node rectangle from (x, y) to
    ''' (x + 0.3, y + 0.5) at its points (-0.5, -0.5) and (0.5, 0.5).
    ''' </summary>
    Private Shared Function MapOnRectangle(ByVal x As Double, ByVal y As Double) As Double(,)
        ' The bar couples only degrees of freedom 1 and 3 with the pattern 1, -1, -1, 1. The
        ' mapped matrix has 16 rows, two for each of the 8 nodes.
        Dim bar(4, 4) As Double, mapped(16, 16) As Double
        bar(1, 1) = 1 : bar(1, 3) = -1 : bar(3, 1) = -1 : bar(3, 3) = 1
        ' Index 0 is padding. Nodes 1 to 4 are the corners, counter-clockwise, and nodes 5 to 8
        ' are the midpoints of the sides between them.
        Dim cornersX() As Double = {0, x, x + 0.3, x + 0.3, x, x + 0.15, x + 0.3, x + 0.15, x}
        Dim cornersY() As Double = {0, y, y, y + 0.5, y + 0.5, y, y + 0.25, y + 0.5, y + 0.25}
        ModelData.Nodes = New Strutture.Node_Type(8) {}
        ModelData.Elements = New Strutture.Element_Type(1) {}
        ModelData.Elements(1).Initialize()
        For k As Integer = 1 To 8
            ModelData.Nodes(k).XCoordinate = cornersX(k) : ModelData.Nodes(k).YCoordinate = cornersY(k)
            ModelData.Elements(1).Nodes(k) = k
        Next
        ' The natural point -0.5 lies a quarter of the way along each side: x + 0.3 * 0.25 = x +
        ' 0.075 and y + 0.5 * 0.25 = y + 0.125. The point 0.5 gives x + 0.225 and y + 0.375 in the
        ' same way.
        ElementShapeFunctions.BuildQuad8Matrices(bar, mapped, 1, x + 0.075, y + 0.125, x + 0.225, y + 0.375)
        Return mapped
    End Function

    <Fact>
    Public Sub AnEightNodeElementMapsABarIntoAFullSymmetricMatrixWhereverItLies()
        ' At (0.1, 0.2) rounding leaves the bilinear map's quadratic term tiny but not zero.
        Dim exact = MapOnRectangle(0, 0), rounded = MapOnRectangle(0.1, 0.2)
        For i As Integer = 1 To 16
            For j As Integer = 1 To 16
                Assert.Equal(exact(i, j), exact(j, i), 12)
                ' Moving the rectangle must leave the mapped matrix unchanged to 9 digits, so its
                ' position does not matter.
                Assert.Equal(exact(i, j), rounded(i, j), 9)
            Next
        Next
        ' A nonzero diagonal entry away from the bar's own entries 1 and 3 shows that the bar is
        ' spread over the element's nodes.
        Assert.NotEqual(0.0, exact(15, 15))
    End Sub

    <Fact>
    Public Sub AFourNodeHostGivesTheBoltEndsTheDisplacementWhereTheyLie()
        ' The rectangle from (0.1, 0.2) to (0.4, 0.7) leaves its quadratic term tiny but not zero.
        Dim cornersX() As Double = {0, 0.1, 0.4, 0.4, 0.1}, cornersY() As Double = {0, 0.2, 0.2, 0.7, 0.7}
        SolverState.Mode = 3
        ModelData.Nodes = New Strutture.Node_Type(4) {}
        ModelData.Elements = New Strutture.Element_Type(1) {}
        ModelData.Elements(1).Initialize()
        ' Row k + 1 holds node k. Column 2 sets its vertical displacement to 100 times its y
        ' coordinate, e.g. 20 for node 1 at y = 0.2.
        ModelData.MatrixB = New Double(5, 2) {}
        For k As Integer = 1 To 4
            ModelData.Nodes(k).XCoordinate = cornersX(k) : ModelData.Nodes(k).YCoordinate = cornersY(k)
            ModelData.Elements(1).Nodes(k) = k
            ModelData.MatrixB(k + 1, 2) = 100 * cornersY(k)
        Next
        ModelData.BeamMaterials = New Strutture.BeamMaterial_Type(1) {}
        ModelData.BeamMaterials(1).YoungModulus = 1 : ModelData.BeamMaterials(1).area = 1
        ModelData.BoltElements = New Strutture.Bolt_Element_Type(1) {}
        ModelData.BoltElements(1).Initialize()
        With ModelData.BoltElements(1)
            .ModelType = ExampleModel.ResourceToken(20327) : .Stage = 1 : .MaterialType = 1 : .PlaneElement(1) = 1 : .PlaneElement(2) = 1
            ' Both ends lie inside the rectangle spanning x from 0.1 to 0.4 and y from 0.2 to 0.7.
            .XValues(1) = 0.175 : .YValues(1) = 0.325 : .XValues(2) = 0.325 : .YValues(2) = 0.575
        End With
        ' The grids are sized for a single bolt. Row 2 of ResultGrid14 receives the end values,
        ' which are read from columns 2 and 4.
        ModelData.ResultGrid14 = New Object(2, 4) {}
        ModelData.ResultGrid7 = New Object(2, 2) {}
        ElementShapeFunctions.ComputeElementShapes(1, New Double(8) {}, New Double(1, 2) {}, 1)
        ' The vertical displacement equals y, so each end gets 100 times its own y.
        Assert.Equal(32.5, CDbl(ModelData.ResultGrid14(2, 2)), 9)
        Assert.Equal(57.5, CDbl(ModelData.ResultGrid14(2, 4)), 9)
    End Sub

    <Fact>
    Public Sub ProgressEventsReachSubscribersAndACancelledTokenStopsTheRun()
        ExampleModel.Build()
        Dim s As Solver = ExampleModel.CreateSolver(Solver.TipiAnalisi.LinearAnalysis)
        Dim staticEvents, modalEvents As Integer
        ' Only the number of label changes is counted; their text is not checked.
        AddHandler s.GetFrmAnalysis_EventManager.Label4_TextChanged_Event, Sub(sender, text) staticEvents += 1
        s.Calcola(CancellationToken.None)
        Assert.True(staticEvents > 0)

        ExampleModel.UseFixedNodes()
        s = ExampleModel.CreateSolver(Solver.TipiAnalisi.ModalAnalysis)
        AddHandler s.GetFrmAnalysisModal_EventManager.Label1_TextChanged_Event, Sub(sender, text) modalEvents += 1
        s.Calcola(CancellationToken.None)
        Assert.True(modalEvents > 0)

        Dim cancel As New CancellationTokenSource()
        ' The token is cancelled from inside the run on the first progress change, so Calcola sees
        ' the cancellation while it is working.
        Dim handler As FrmAnalysis_EventManager.ProgressBar4_ValChanged_EventEventHandler = Sub(sender, val) cancel.Cancel()
        ExampleModel.Build()
        s = ExampleModel.CreateSolver(Solver.TipiAnalisi.LinearAnalysis)
        AddHandler s.GetFrmAnalysis_EventManager.ProgressBar4_ValChanged_Event, handler
        Try
            ' xUnit's Assert.Throws matches the exact type, so a derived exception such as
            ' OperationCanceledException would fail this test.
            Dim e = Assert.Throws(Of Exception)(Sub() s.Calcola(cancel.Token))
            Assert.Equal("Analysis interrupted by the user.", e.Message)
        Finally
            ' Detaching in Finally removes the handler even when an assertion above fails.
            RemoveHandler s.GetFrmAnalysis_EventManager.ProgressBar4_ValChanged_Event, handler
        End Try
    End Sub
End Class
