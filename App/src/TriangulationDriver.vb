''' <summary>
''' Reorders the nodes of the mesh held in Module_VariabiliPubbliche. It copies the XCoordinate and
''' YCoordinate of each cy entry and the Nodes of each cz entry into local 1-based arrays. It then
''' builds neighbour tables and a node adjacency list with routines picked by d, and passes the
''' adjacency to NodeRenumbering to get a permutation and its inverse. Coordinates are reordered and
''' written back, each element's node numbers are mapped through the inverse, and e is set from the
''' returned half bandwidth. Each stage reads arrays filled by the stage before, so the call order
''' cannot change.
''' </summary>
Friend Module TriangulationDriver

    ''' <summary>
    ''' These hold the upper bounds last read from cy and cz, and every call overwrites them.
    ''' </summary>
    Private meshNodeCount As Int32
    Private meshElementCount As Int32

    Public Function Triangulate() As Boolean

        Dim coords As Double(,)
        Dim connectivity As Int32(,)
        Dim neighbours As Int32(,)
        Dim offsets As Int32()
        Dim adjacency As Int32()
        Dim permutation As Int32()
        Dim inverse As Int32()
        Dim adjacencyCount As Int32
        Dim bandwidth As Int32

        Dim i As Int32
        Dim j As Int32
        Dim node As Int32
        Dim nodeCount As Int32
        Dim elementCount As Int32
        Dim nodesPerElement As Int16
        Dim coordDims As Int16

        ' UBound serves as the count because every loop below runs from 1, so index 0 of each
        ' array is never used.
        meshNodeCount = UBound(Module_VariabiliPubbliche.cy)
        meshElementCount = UBound(Module_VariabiliPubbliche.cz)

        ' With an upper bound of 0 there is nothing to renumber, so cy, cz and e are left
        ' untouched and the caller gets False.
        If (meshNodeCount = 0) Then

            Return (False)

        End If

        coordDims = 2

        nodeCount = meshNodeCount
        elementCount = meshElementCount

        ' d values 1 to 4 give 3, 6, 4 or 8 nodes per element, and the same value picks the
        ' routine in every later Select.
        Select Case (Module_VariabiliPubbliche.d)

            Case 1 : nodesPerElement = 3

            Case 2 : nodesPerElement = 6

            Case 3 : nodesPerElement = 4

            Case 4 : nodesPerElement = 8

        End Select

        'Alloco inizialmente....
        ReDim coords(coordDims, nodeCount)

        ' Rows 1 and 2 of coords take X and Y of node i, while row and column 0 exist after ReDim
        ' but are never read.
        For i = 1 To nodeCount

            coords(1, i) = Module_VariabiliPubbliche.cy(i).XCoordinate
            coords(2, i) = Module_VariabiliPubbliche.cy(i).YCoordinate

        Next

        ' connectivity(j, i) is node j of element i, kept in the order of cz(i).Nodes.
        ReDim connectivity(nodesPerElement, elementCount)

        'Copia 1.......
        For i = 1 To elementCount

            For j = 1 To nodesPerElement

                connectivity(j, i) = Module_VariabiliPubbliche.cz(i).Nodes(j)

            Next

        Next

        ' neighbours gets three rows per element for d 1 and 2 and four rows for d 3 and 4. Both
        ' adjacency passes below read what the builder leaves in it.
        Select Case (Module_VariabiliPubbliche.d)

            Case 1

                ReDim neighbours(3, elementCount)

                TriangulationIndexer.BuildEdgeTable(elementCount, connectivity, neighbours)

            Case 2

                ReDim neighbours(3, elementCount)

                TriangulationIndexerVariant.BuildEdgeTableAlt(elementCount, connectivity, neighbours)

            Case 3

                ReDim neighbours(4, elementCount)

                ArrayRoutines.BuildPairTable(elementCount, connectivity, neighbours)

            Case 4

                ReDim neighbours(4, elementCount)

                ArrayRoutines.BuildPairTable(elementCount, connectivity, neighbours)

        End Select

        ' Adjacency is built in two passes. The count routine fills offsets and returns the total
        ' in adjacencyCount, which sizes adjacency before the fill routine writes into it.
        ReDim offsets(nodeCount + 1)

        Select Case (Module_VariabiliPubbliche.d)

            Case 1

                TriangulationIndexer.CountNeighbors(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets)

            Case 2

                TriangulationIndexerVariant.CountEdgeIncidence(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets)

            Case 3

                QuadIndexer.CountNeighbors(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets)

            Case 4

                ArrayRoutines.ComputeCounts(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets)

        End Select

        ReDim adjacency(adjacencyCount)

        Select Case (Module_VariabiliPubbliche.d)

            Case 1

                TriangulationIndexer.FillNeighbors(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets, adjacency)

            Case 2

                TriangulationIndexerVariant.FillEdgeAdjacency(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets, adjacency)

            Case 3

                QuadIndexer.FillNeighbors(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets, adjacency)

            Case 4

                ArrayRoutines.ComputeLabels(nodeCount, elementCount, connectivity, neighbours, adjacencyCount, offsets, adjacency)

        End Select

        ' HalfBandwidth reads both permutation and inverse, so it must run after
        ' ReverseCuthillMcKee and InvertPermutation.
        ReDim permutation(nodeCount)

        NodeRenumbering.ReverseCuthillMcKee(nodeCount, adjacencyCount, offsets, adjacency, permutation)

        ReDim inverse(nodeCount)

        NodeRenumbering.InvertPermutation(nodeCount, permutation, inverse)

        bandwidth = NodeRenumbering.HalfBandwidth(nodeCount, adjacencyCount, offsets, adjacency, permutation, inverse)

        ' After this call the loop below copies column i of the reordered coords to cy(i).
        NodeRenumbering.PermuteCoordinates(nodeCount, coords, permutation)

        For i = 1 To nodeCount

            ' Resets each node's Name to its position, which now matches the new numbering.
            Module_VariabiliPubbliche.cy(i).Name = i
            Module_VariabiliPubbliche.cy(i).XCoordinate = coords(1, i)
            Module_VariabiliPubbliche.cy(i).YCoordinate = coords(2, i)

        Next

        ' Each stored node number is replaced by its image under inverse, and the result goes to
        ' both connectivity and cz(j).Nodes(i). For example, if inverse(7) = 2, every element that
        ' listed node 7 now lists node 2.
        For i = 1 To nodesPerElement

            For j = 1 To elementCount

                node = connectivity(i, j)

                connectivity(i, j) = inverse(node)

                Module_VariabiliPubbliche.cz(j).Nodes(i) = connectivity(i, j)

            Next

        Next

        ' e is set one above the HalfBandwidth result, so a result of 4 stores 5.
        Module_VariabiliPubbliche.e = bandwidth + 1

        ' The results leave through cy, cz and e; the local arrays are dropped here.
        coords = Nothing
        connectivity = Nothing
        offsets = Nothing
        adjacency = Nothing
        permutation = Nothing
        inverse = Nothing

        Return (True)

    End Function

End Module
