Imports System.Threading
Imports DaltaBex

''' <summary>
''' Drives one example run: it builds and renumbers the example model, adds the inputs the chosen
''' analysis needs, solves it, and prints the result grid that matches that analysis.
''' </summary>
Module Program
    ''' <summary>
    ''' Both handlers add to this shared counter, so it ends as the total of all events raised by
    ''' the three managers during the run.
    ''' </summary>
    Public EventCount As Integer
    ''' <summary>
    ''' Set only by the lambda added in Main, so it holds the last iteration value reported and is
    ''' printed by PrintTimeHistory.
    ''' </summary>
    Public Iterations As Integer

    Public Sub OnValue(ByVal sender As Object, ByVal val As Integer)
        EventCount += 1
    End Sub

    Public Sub OnText(ByVal sender As Object, ByVal text As String)
        EventCount += 1
    End Sub

    ''' <summary>Subscribes OnValue or OnText to every event of the three managers.</summary>
    Public Sub Subscribe(ByVal s As Solver)
        For Each manager As Object In New Object() {s.GetRSLEventManager, s.GetFrmAnalysis_EventManager, s.GetFrmAnalysisModal_EventManager}
            For Each ev In manager.GetType().GetEvents()
                ' Index 1 is the parameter after the sender; a String argument selects OnText, any
                ' other type selects OnValue, and CreateDelegate needs that method's signature to
                ' fit the event's delegate.
                Dim argument = ev.EventHandlerType.GetMethod("Invoke").GetParameters()(1).ParameterType
                ev.AddEventHandler(manager, [Delegate].CreateDelegate(ev.EventHandlerType, GetType(Program).GetMethod(If(argument Is GetType(String), "OnText", "OnValue"))))
            Next
        Next
    End Sub

    Sub Main(ByVal args() As String)
        Dim analysis As Solver.TipiAnalisi = Solver.TipiAnalisi.LinearAnalysis
        ' An unknown name in args(0) makes Enum.Parse throw before any model is built.
        If args.Length > 0 Then analysis = [Enum].Parse(Of Solver.TipiAnalisi)(args(0))
        ExampleModel.Build()
        ExampleModel.MeshRegion()
        ' Measured before Renumber so the printed line can compare the widths before and after.
        Dim bandBefore As Integer = ExampleModel.HalfBand(ExampleModel.Elements)
        ExampleModel.Renumber()
        Console.WriteLine("Half band width: " & bandBefore & " before renumbering, " & ExampleModel.HalfBand(ExampleModel.Elements) & " after (e = " & Module_VariabiliPubbliche.e & ", LSB = " & ExampleModel.LSB & ")")
        Dim nonlinear As Boolean = analysis = Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity OrElse analysis = Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability OrElse analysis = Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction
        ' The second argument is read as a water strategy for nonlinear runs and as a solution
        ' type otherwise; CShort throws on non-numeric text.
        If args.Length > 1 AndAlso nonlinear Then ExampleModel.WaterStrategy = CShort(args(1))
        If args.Length > 1 AndAlso Not nonlinear Then ExampleModel.SolutionType = CShort(args(1))
        If nonlinear Then ExampleModel.UseStrengthMaterial(analysis)
        If analysis = Solver.TipiAnalisi.ModalAnalysis Then ExampleModel.UseFixedNodes()
        If analysis = Solver.TipiAnalisi.LinearAnalysis OrElse analysis = Solver.TipiAnalisi.ModalAnalysis Then ExampleModel.UseBolt()
        ' Depends on the enum order: every value from SteadyStateAnalysisFull upward gets a water
        ' table.
        If analysis >= Solver.TipiAnalisi.SteadyStateAnalysisFull Then ExampleModel.UseWaterTable()
        ' Inclusive range, so both DynamicAnalysis and the seismic kinds between the two bounds
        ' get an earthquake.
        If analysis >= Solver.TipiAnalisi.SeismicAnalysis_VariableDamping AndAlso analysis <= Solver.TipiAnalisi.DynamicAnalysis Then ExampleModel.UseEarthquake()
        If analysis = Solver.TipiAnalisi.DynamicAnalysis Then ExampleModel.UseDynamicLoads()
        Dim s As Solver = ExampleModel.CreateSolver(analysis)
        ' Handlers must be attached before Calcola, or the progress events raised while solving
        ' are not counted.
        Subscribe(s)
        ' This event now has two handlers: one counts it, and this one records its value.
        AddHandler s.GetRSLEventManager.ProIteration_ValChanged_Event, Sub(sender As Object, v As Integer) Iterations = v
        ' The token source is never cancelled, so the run always goes to completion.
        s.Calcola(New CancellationTokenSource().Token)
        Dim r As Solver.RisultatiAnalisi = s.GeneraRisultati()
        Console.WriteLine("Analysis: " & analysis.ToString())
        ' The order matters: modal runs come first, then seepage kinds, then time histories only
        ' when that grid exists, else plain displacements.
        If analysis = Solver.TipiAnalisi.ModalAnalysis Then
            PrintModes(r)
        ElseIf analysis >= Solver.TipiAnalisi.SteadyStateAnalysisFull Then
            PrintPorePressures(r)
        ElseIf r.frm_TimeHistoryNodes_Grids_ind0 IsNot Nothing Then
            PrintTimeHistory(r)
        Else
            PrintDisplacements(r)
        End If
        If nonlinear Then PrintSteps(r)
        PrintSegments(r)
        Console.WriteLine("Progress events: " & EventCount)
    End Sub

    Private Sub PrintDisplacements(ByVal r As Solver.RisultatiAnalisi)
        Dim d = r.Frm_Displacements_VSFlexGrid1
        If d Is Nothing Then Console.WriteLine("No displacements.") : Return
        Console.WriteLine("Node      X        Y        ux (cm)      uy (cm)")
        ' Step 2 prints odd nodes only, and grid row n+1 holds node n, so node 1 is read from row
        ' 2.
        For n As Integer = 1 To UBound(ExampleModel.Nodes) Step 2
            Console.WriteLine(String.Format("{0,4} {1,8:F3} {2,8:F3} {3,12:G5} {4,12:G5}", n, ExampleModel.Nodes(n).XCoordinate, ExampleModel.Nodes(n).YCoordinate, d(n + 1, 1), d(n + 1, 2)))
        Next
    End Sub

    Private Sub PrintSegments(ByVal r As Solver.RisultatiAnalisi)
        Dim segments = r.G_BoltSegments
        Dim forces = r.Frm_GaussSTresses_VSFlexGrid3
        ' Segments start at index 1; segment i takes its force from row i+1, or "-" when no stress
        ' grid exists.
        For i As Integer = 1 To UBound(segments)
            Console.WriteLine(String.Format("Segment {0} in element {1}: ({2:F3}, {3:F3})-({4:F3}, {5:F3}), axial force {6}", i, segments(i).PlaneElem, segments(i).X1, segments(i).Y1, segments(i).X2Coordinate, segments(i).Y2Coordinate, If(forces Is Nothing, "-", forces(i + 1, 1))))
        Next
    End Sub

    ''' <summary>Stage 1 of the seepage grid: head (column 1) and pore pressure (column 3) by node.</summary>
    Private Sub PrintPorePressures(ByVal r As Solver.RisultatiAnalisi)
        Dim w = r.Frm_Displacements_VSFlexGrid2
        If w Is Nothing Then Console.WriteLine("No pore pressures.") : Return
        Console.WriteLine("Node      X        Y     head (m)   u (kPa)")
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            Console.WriteLine(String.Format("{0,4} {1,8:F3} {2,8:F3} {3,10:F4} {4,10:F3}", n, ExampleModel.Nodes(n).XCoordinate, ExampleModel.Nodes(n).YCoordinate, w(n + 1, 1), w(n + 1, 3)))
        Next
    End Sub

    Private Sub PrintTimeHistory(ByVal r As Solver.RisultatiAnalisi)
        Dim g = r.frm_TimeHistoryNodes_Grids_ind0(0)
        ' Row 3, column 0 of the first time-history grid holds the monitored node.
        Console.WriteLine("Monitored node " & g(3, 0) & ", earthquake 1, runs: " & Iterations)
        Console.WriteLine(" step   t (s)       ux (m)     ax (m/s2)")
        ' Each step uses six columns, and only every third step is printed: k=1 reads columns 1
        ' and 5, and k=4 reads columns 19 and 23.
        For k As Integer = 1 To UBound(g, 2) \ 6 Step 3
            Console.WriteLine(String.Format("{0,5} {1,7:F2} {2,12:G4} {3,12:G4}", k, g(1, 6 * k - 5), g(3, 6 * k - 5), g(3, 6 * k - 1)))
        Next
    End Sub

    ''' <summary>ResultGrid18: one row per increment or safety factor.</summary>
    Private Sub PrintSteps(ByVal r As Solver.RisultatiAnalisi)
        Dim g = r.Frm_NonlinearRepot_VSFlexGrid1
        Console.WriteLine("Step   factor  iterations  max displacement (cm)  status")
        ' Row 0 is skipped; rows 1 to UBound hold one step each.
        For i As Integer = 1 To UBound(g, 1)
            Console.WriteLine(String.Format("{0,4} {1,8} {2,11} {3,22} {4,7}", i, g(i, 0), g(i, 1), g(i, 2), g(i, 3)))
        Next
    End Sub

    Private Sub PrintModes(ByVal r As Solver.RisultatiAnalisi)
        Dim m = r.Frm_ModalShapes_VSFlexGrid1
        If m Is Nothing Then Console.WriteLine("No modes.") : Return
        ' Shape rows are n+2 for node n, so with 10 nodes they fill rows 3 to 12 and the
        ' eigenvalues sit in row 13.
        Dim eigenRow As Integer = UBound(ExampleModel.Nodes) + 3
        Dim line As String = "Eigenvalues:"
        For mode As Integer = 1 To r.NMODES
            ' Mode k's eigenvalue is in column 2k, so mode 1 is read from column 2.
            line &= " " & Convert.ToString(m(eigenRow, 2 * mode))
        Next
        Console.WriteLine(line)
        Console.WriteLine("Mode 1 shape (node, x, y):")
        For n As Integer = 1 To UBound(ExampleModel.Nodes) Step 2
            ' Columns 1 and 2 hold the x and y components of the first mode.
            Console.WriteLine(String.Format("{0,4} {1,12:G5} {2,12:G5}", n, m(n + 2, 1), m(n + 2, 2)))
        Next
    End Sub
End Module
