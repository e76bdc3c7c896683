Imports System.Threading
Imports DaltaBex

Module Program
    Public EventCount As Integer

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
                Dim argument = ev.EventHandlerType.GetMethod("Invoke").GetParameters()(1).ParameterType
                ev.AddEventHandler(manager, [Delegate].CreateDelegate(ev.EventHandlerType, GetType(Program).GetMethod(If(argument Is GetType(String), "OnText", "OnValue"))))
            Next
        Next
    End Sub

    Sub Main(ByVal args() As String)
        Dim analysis As Solver.TipiAnalisi = Solver.TipiAnalisi.LinearAnalysis
        If args.Length > 0 Then analysis = [Enum].Parse(Of Solver.TipiAnalisi)(args(0))
        ExampleModel.Build()
        ExampleModel.MeshRegion()
        Dim bandBefore As Integer = ExampleModel.HalfBand(ExampleModel.Elements)
        ExampleModel.Renumber()
        Console.WriteLine("Half band width: " & bandBefore & " before renumbering, " & ExampleModel.HalfBand(ExampleModel.Elements) & " after (e = " & Module_VariabiliPubbliche.e & ", LSB = " & ExampleModel.LSB & ")")
        If args.Length > 1 Then ExampleModel.SolutionType = CShort(args(1))
        If analysis = Solver.TipiAnalisi.ModalAnalysis Then ExampleModel.UseFixedNodes()
        Dim s As Solver = ExampleModel.CreateSolver(analysis)
        Subscribe(s)
        s.Calcola(New CancellationTokenSource().Token)
        Dim r As Solver.RisultatiAnalisi = s.GeneraRisultati()
        Console.WriteLine("Analysis: " & analysis.ToString())
        If analysis = Solver.TipiAnalisi.ModalAnalysis Then
            PrintModes(r)
        Else
            PrintDisplacements(r)
        End If
        Console.WriteLine("Progress events: " & EventCount)
    End Sub

    Private Sub PrintDisplacements(ByVal r As Solver.RisultatiAnalisi)
        Dim d = r.Frm_Displacements_VSFlexGrid1
        If d Is Nothing Then Console.WriteLine("No displacements.") : Return
        Console.WriteLine("Node      X        Y        ux (cm)      uy (cm)")
        For n As Integer = 1 To UBound(ExampleModel.Nodes) Step 2
            Console.WriteLine(String.Format("{0,4} {1,8:F3} {2,8:F3} {3,12:G5} {4,12:G5}", n, ExampleModel.Nodes(n).XCoordinate, ExampleModel.Nodes(n).YCoordinate, d(n + 1, 1), d(n + 1, 2)))
        Next
    End Sub

    Private Sub PrintModes(ByVal r As Solver.RisultatiAnalisi)
        Dim m = r.Frm_ModalShapes_VSFlexGrid1
        If m Is Nothing Then Console.WriteLine("No modes.") : Return
        Dim line As String = "Eigenvalue row:"
        For c As Integer = 0 To UBound(m, 2)
            line &= " " & Convert.ToString(m(0, c))
        Next
        Console.WriteLine(line)
        For n As Integer = 1 To UBound(ExampleModel.Nodes) Step 2
            Console.WriteLine(String.Format("{0,4} {1,12} {2,12}", n, m(n + 1, 1), m(n + 1, 2)))
        Next
    End Sub
End Module
