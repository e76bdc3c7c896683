Imports System.Threading
Imports DaltaBex
Imports Example
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests run one at a time because BuildGrid and TriangulationDriver work on shared
''' Module_VariabiliPubbliche arrays and ExampleModel state.
''' </summary>
Public Class RenumberingTests
    ' Node positions (x, y pairs, in half cells) of the elements of one grid cell, per element type.
    Private Shared ReadOnly Shapes As Integer()()() = {Nothing,
        New Integer()() {New Integer() {0, 0, 2, 0, 2, 2}, New Integer() {0, 0, 2, 2, 0, 2}},
        New Integer()() {New Integer() {0, 0, 2, 0, 2, 2, 1, 0, 2, 1, 1, 1}, New Integer() {0, 0, 2, 2, 0, 2, 1, 1, 1, 2, 0, 1}},
        New Integer()() {New Integer() {0, 0, 2, 0, 2, 2, 0, 2}},
        New Integer()() {New Integer() {0, 0, 2, 0, 2, 2, 0, 2, 1, 0, 2, 1, 1, 2, 0, 1}}}

    ''' <summary>6 x 2 cells of element type d in Module_VariabiliPubbliche, nodes numbered row by row.</summary>
    Private Shared Sub BuildGrid(ByVal d As Short)
        Dim id(12, 4) As Integer, n As Integer
        Module_VariabiliPubbliche.d = d
        ReDim Module_VariabiliPubbliche.cy(0)
        For y As Integer = 0 To 4
            For x As Integer = 0 To 12
                ' Type 2 takes every half-cell point, types 1 and 3 only points with both
                ' coordinates even, and type 4 also points with one even coordinate; so (1,0) is a
                ' node for types 2 and 4, and (1,1) only for type 2.
                If d = 2 Or (x Mod 2 = 0 And y Mod 2 = 0) Or (d = 4 And (x Mod 2 = 0 Or y Mod 2 = 0)) Then
                    n += 1 : id(x, y) = n
                    ' Nodes are numbered as they are found, y in the outer loop, so numbering runs
                    ' row by row along the 13-point rows.
                    ReDim Preserve Module_VariabiliPubbliche.cy(n)
                    Module_VariabiliPubbliche.cy(n).XCoordinate = x : Module_VariabiliPubbliche.cy(n).YCoordinate = y
                End If
            Next
        Next
        ' Twelve cells times the shapes per cell: 24 elements for types 1 and 2, 12 for types 3
        ' and 4.
        ReDim Module_VariabiliPubbliche.cz(12 * Shapes(d).Length)
        n = 0
        For cell As Integer = 0 To 11
            For Each shape In Shapes(d)
                n += 1
                Module_VariabiliPubbliche.cz(n).Initialize()
                For j As Integer = 1 To shape.Length \ 2
                    ' The cell gives the offset in half cells: cell 7 is column 1, row 1, so its
                    ' shape offsets are added to (2, 2).
                    Module_VariabiliPubbliche.cz(n).Nodes(j) = id(2 * (cell Mod 6) + shape(2 * j - 2), 2 * (cell \ 6) + shape(2 * j - 1))
                Next
            Next
        Next
    End Sub

    ''' <summary>The points of every element's nodes, element by element.</summary>
    Private Shared Function ElementPoints() As List(Of String)
        ' Elements are compared by the coordinates of their nodes, not by node numbers, so the
        ' list stays equal when triangulation only renumbers; zero entries are left out.
        Return Module_VariabiliPubbliche.cz.Skip(1).SelectMany(Function(el) el.Nodes.Skip(1).Where(Function(n) n > 0)).
            Select(Function(n) Module_VariabiliPubbliche.cy(n).XCoordinate & "," & Module_VariabiliPubbliche.cy(n).YCoordinate).ToList()
    End Function

    <Fact>
    Public Sub TriangulateShrinksTheBandOfEveryElementType()
        For d As Short = 1 To 4
            BuildGrid(d)
            Dim before As Integer = ExampleModel.HalfBand(Module_VariabiliPubbliche.cz)
            Dim points = ElementPoints()
            ' Sorted coordinates let the node set be compared whatever order the nodes end up in.
            Dim nodes = Module_VariabiliPubbliche.cy.Skip(1).Select(Function(p) p.XCoordinate & "," & p.YCoordinate).OrderBy(Function(p) p).ToList()
            Assert.True(TriangulationDriver.Triangulate())
            Dim after As Integer = ExampleModel.HalfBand(Module_VariabiliPubbliche.cz)
            Assert.True(after < before, $"type {d}: half band {before} -> {after}")
            Assert.Equal(after + 1, Module_VariabiliPubbliche.e)
            Assert.Equal(points, ElementPoints())
            Assert.Equal(nodes, Module_VariabiliPubbliche.cy.Skip(1).Select(Function(p) p.XCoordinate & "," & p.YCoordinate).OrderBy(Function(p) p).ToList())
            ' After triangulation node i must carry Name i, so names follow the new order.
            Assert.All(Enumerable.Range(1, UBound(Module_VariabiliPubbliche.cy)), Sub(i) Assert.Equal(i, Module_VariabiliPubbliche.cy(i).Name))
        Next
    End Sub

    Private Shared Function Displacements() As Dictionary(Of String, Double)
        Dim s As Solver = ExampleModel.CreateSolver(Solver.TipiAnalisi.LinearAnalysis)
        s.Calcola(CancellationToken.None)
        Dim u = s.GeneraRisultati().Frm_Displacements_VSFlexGrid1
        Dim byPoint As New Dictionary(Of String, Double)
        For n As Integer = 1 To UBound(ExampleModel.Nodes)
            ' Keys use coordinates, so the plain and renumbered runs can be matched node by node;
            ' result row n + 1 holds node n, with x in column 1 and y in column 2.
            byPoint(ExampleModel.Nodes(n).XCoordinate & "," & ExampleModel.Nodes(n).YCoordinate & ",x") = u(n + 1, 1)
            byPoint(ExampleModel.Nodes(n).XCoordinate & "," & ExampleModel.Nodes(n).YCoordinate & ",y") = u(n + 1, 2)
        Next
        Return byPoint
    End Function

    <Fact>
    Public Sub RenumberedExampleGivesTheSameDisplacementsWithItsLSB()
        ExampleModel.Build()
        Dim plain = Displacements()
        ' The model is built again so the renumbered run does not start from the state left by the
        ' first solve.
        ExampleModel.Build()
        ExampleModel.Renumber()
        ' The dense band solver reads LSB; a band too narrow for the renumbered mesh fails here.
        ExampleModel.SolutionType = 1
        Dim renumbered = Displacements()
        ExampleModel.SolutionType = 2
        For Each point In plain.Keys
            ' Displacements must agree to 9 decimal places at every point of the plain run.
            Assert.Equal(plain(point), renumbered(point), 9)
        Next
    End Sub
End Class
