Imports Xunit

Public Class MeshGenerationTests

    ''' <summary>
    ''' Meshes the loops with GenerateMesh (smoothing 0.5 and 2: hflag on and off) and checks the
    ''' mesh: every triangle positive, areas adding up to area, none with its centroid inside the
    ''' box hole (x0, x1, y0, y1), every boundary vertex used, and the edges of one triangle only
    ''' adding up to the boundary's length (shared curves meshed from both sides alike).
    ''' </summary>
    Private Shared Sub MeshAndCheck(ByVal mode As Integer, ByVal xy As Double(), ByVal sizes As Integer(), ByVal curves As Integer(), ByVal codes As Integer(), ByVal area As Double, ByVal perimeter As Double, ByVal hole As Double())
        For Each smoothing In New Double() {0.5, 2.0}
            Dim nodes(2, 5000) As Double, elements(3, 8000) As Integer, markers(8000) As Integer, regions(350) As Integer
            Dim nodeCount As Integer = xy.Length \ 2, elementCount, polygonCount As Integer
            For i As Integer = 1 To nodeCount
                nodes(1, i) = xy(2 * i - 2) : nodes(2, i) = xy(2 * i - 1)
            Next
            Dim count As Integer = sizes.Length, nvbc(count) As Integer, icur(count) As Integer, ivrt(400) As Integer
            For i As Integer = 1 To count : nvbc(i) = sizes(i - 1) : icur(i) = codes(i - 1) : Next
            For i As Integer = 1 To curves.Length : ivrt(i) = curves(i - 1) : Next
            Call New Triangulator().GenerateMesh(nodeCount, nodes, elementCount, elements, 1.0, 30.0, 20.0, smoothing, 1.5, 50, 60, count, nvbc, icur, ivrt, mode, markers, regions, polygonCount)
            Dim total As Double = 0.0, used(nodeCount) As Boolean, sides As New Dictionary(Of Long, Double)
            For e As Integer = 1 To elementCount
                Dim a = elements(1, e), b = elements(2, e), c = elements(3, e)
                Dim twice = (nodes(1, b) - nodes(1, a)) * (nodes(2, c) - nodes(2, a)) - (nodes(1, c) - nodes(1, a)) * (nodes(2, b) - nodes(2, a))
                Assert.True(twice > 0.0)
                total += twice / 2
                used(a) = True : used(b) = True : used(c) = True
                For Each side In {a, b, b, c, c, a}.Chunk(2)
                    Dim key As Long = Math.Min(side(0), side(1)) * 10000L + Math.Max(side(0), side(1))
                    If sides.Remove(key) Then Continue For
                    sides(key) = Math.Sqrt((nodes(1, side(0)) - nodes(1, side(1))) ^ 2 + (nodes(2, side(0)) - nodes(2, side(1))) ^ 2)
                Next
                Dim x = (nodes(1, a) + nodes(1, b) + nodes(1, c)) / 3, y = (nodes(2, a) + nodes(2, b) + nodes(2, c)) / 3
                If hole IsNot Nothing Then Assert.False(x > hole(0) And x < hole(1) And y > hole(2) And y < hole(3))
            Next
            Assert.Equal(area, total, 9)
            Assert.Equal(perimeter, sides.Values.Sum(), 9)
            For i As Integer = 1 To xy.Length \ 2 : Assert.True(used(i)) : Next
        Next
    End Sub

    ''' <summary>Mode 1: a 4 x 2 rectangle (counter-clockwise) with a 1 x 0.5 hole (clockwise).</summary>
    <Fact>
    Public Sub Mode1_RectangleWithHole()
        MeshAndCheck(1, New Double() {0, 0, 4, 0, 4, 2, 0, 2, 1.5, 0.75, 1.5, 1.25, 2.5, 1.25, 2.5, 0.75}, New Integer() {4, 4}, New Integer() {}, New Integer() {0, 0}, 7.5, 15.0, New Double() {1.5, 2.5, 0.75, 1.25})
    End Sub

    ''' <summary>Mode 2: regions 1 and 2, side by side, sharing the curve 2-5 (negative entries).</summary>
    <Fact>
    Public Sub Mode2_TwoRegionsSharingACurve()
        MeshAndCheck(2, New Double() {0, 0, 2, 0, 4, 0, 4, 2, 2, 2, 0, 2}, New Integer() {4, 4}, New Integer() {1, -2, 5, 6, 2, 3, 4, -5}, New Integer() {1, 2}, 8.0, 12.0, Nothing)
    End Sub
End Class
