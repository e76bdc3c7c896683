''' <summary>
''' The application's global model, read and written by TriangulationDriver: the same arrays the
''' calling program hands to Solver as G_Nodes and G_Elements. Arrays are 1-based, slot 0 unused.
''' </summary>
Friend Module Module_VariabiliPubbliche
    ''' <summary>Element type: 1 = 3-node triangle, 2 = 6-node triangle, 3 = 4-node quad, 4 = 8-node quad.</summary>
    Public d As Short
    Public cy() As DaltaBex.Strutture.Node_Type
    Public cz() As DaltaBex.Strutture.Element_Type
    ''' <summary>Band width + 1 after Triangulate: what Solver takes as LSB.</summary>
    Public e As Integer
End Module
