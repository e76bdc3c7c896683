Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

Public Class TimeHistoryTests
    Private Shared Runs As Integer

    Private Shared Sub OnIteration(ByVal sender As Object, ByVal val As Integer)
        Runs = val
    End Sub

    ''' <summary>Runs the analysis and returns the time-history grids, one per earthquake.</summary>
    Private Shared Function Run(ByVal analysis As Solver.TipiAnalisi) As List(Of Double(,))
        Dim s As Solver = ExampleModel.CreateSolver(analysis)
        Runs = 0
        AddHandler s.GetRSLEventManager.ProIteration_ValChanged_Event, AddressOf OnIteration
        Try
            s.Calcola(CancellationToken.None)
        Finally
            RemoveHandler s.GetRSLEventManager.ProIteration_ValChanged_Event, AddressOf OnIteration
        End Try
        Return s.GeneraRisultati().frm_TimeHistoryNodes_Grids_ind0
    End Function

    ''' <summary>x acceleration of monitored row 'row' (3 is the first monitored node) at step k.</summary>
    Private Shared Function Ax(ByVal g As Double(,), ByVal row As Integer, ByVal k As Integer) As Double
        Return g(row, 6 * k - 1)
    End Function

    ''' <summary>At rest before the record starts (step 5), moving while it acts.</summary>
    Private Shared Sub AssertQuietThenMoving(ByVal g As Double(,))
        Dim peak As Double = 0
        For k As Integer = 1 To 4
            Assert.Equal(0, Ax(g, 3, k))
        Next
        For k As Integer = 5 To 44
            peak = Math.Max(peak, Math.Abs(Ax(g, 3, k)))
        Next
        Assert.InRange(peak, 0.05, 10)
    End Sub

    <Fact>
    Public Sub ConstantDampingDrivesTheBaseWithTheRecord()
        ExampleModel.Build()
        ExampleModel.UseEarthquake()
        ExampleModel.MonitorisedNodes = {0, ExampleModel.MonitorisedNodes(1), 3}
        Dim g = Run(Solver.TipiAnalisi.SeismicAnalysis_ConstantDamping)(0)
        AssertQuietThenMoving(g)
        ' The penalty mass makes the base node follow the record with the opposite sign.
        For k As Integer = 1 To 60
            Assert.Equal(-ExampleModel.GroundAccelerations(1)(k), Ax(g, 4, k), 4)
        Next
        Assert.Equal(1, Runs)
        ' The four-component state: its stage block takes 8 columns, and the strains take the
        ' stiffness's plane B, so no hoop strain.
        ExampleModel.Stare = 3
        Assert.Equal(0.0, CDbl(ExampleRuns.Run(Solver.TipiAnalisi.SeismicAnalysis_ConstantDamping).Frm_Strains_VSFlexGrid1(2, 4)))
    End Sub

    <Fact>
    Public Sub VariableDampingIteratesAndChangesTheResponse()
        ExampleModel.Build()
        ExampleModel.UseEarthquake()
        Dim constant = Run(Solver.TipiAnalisi.SeismicAnalysis_ConstantDamping)(0)
        Dim variable = Run(Solver.TipiAnalisi.SeismicAnalysis_VariableDamping)(0)
        AssertQuietThenMoving(variable)
        Assert.InRange(Runs, 2, 5)
        Assert.NotEqual(Ax(constant, 3, 20), Ax(variable, 3, 20), 4)
        ' A bolt joining the first and the last triangle stiffens the block for the first frequency.
        ExampleModel.UseBolt()
        With ExampleModel.Bolts(1)
            .ModelType = ExampleModel.ResourceToken(18502) : .PlaneElement(1) = 1 : .PlaneElement(2) = UBound(ExampleModel.Elements)
            .XValues(1) = 0.6 : .YValues(1) = 0.1 : .XValues(2) = 3.4 : .YValues(2) = 1.9
        End With
        Assert.NotEqual(Ax(variable, 3, 20), Ax(Run(Solver.TipiAnalisi.SeismicAnalysis_VariableDamping)(0), 3, 20), 4)
    End Sub

    <Fact>
    Public Sub DynamicAnalysisAddsTheDynamicLoad()
        ExampleModel.Build()
        ExampleModel.UseEarthquake()
        ExampleModel.UseDynamicLoads()
        AssertQuietThenMoving(Run(Solver.TipiAnalisi.DynamicAnalysis)(0))
    End Sub

    <Fact>
    Public Sub EachEarthquakeScalesItsDynamicLoadsByItsOwnRecord()
        ExampleModel.Build()
        ExampleModel.UseEarthquake()
        ExampleModel.UseDynamicLoads()
        ' A second record twice the first: the linear response of the second must be twice the first.
        Dim doubled(60) As Single
        For k As Integer = 1 To 60
            doubled(k) = 2 * ExampleModel.GroundAccelerations(1)(k)
        Next
        ExampleModel.GroundAccelerations.Add(doubled)
        ExampleModel.Earthquakes = 2
        ExampleModel.DTIM = {0, 0.01, 0.01} : ExampleModel.nStep = {0, 61, 61} : ExampleModel.PGATime = {0, 0.6F, 0.6F}
        Dim grids = Run(Solver.TipiAnalisi.SeismicAnalysis_ConstantDamping)
        For k As Integer = 5 To 44
            Assert.Equal(2 * grids(0)(3, 6 * k - 5), grids(1)(3, 6 * k - 5), 9)
        Next
    End Sub
End Class
