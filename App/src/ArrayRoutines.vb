''' <summary>
''' Builds a compressed node adjacency for a mesh whose elements each list eight nodes: the entries
''' from offsets(i) to offsets(i+1)-1 of adjacency name the nodes paired with node i. BuildPairTable
''' links elements that share a side given by corner nodes 1 to 4, writing neighbors(side, elem),
''' with -1 where no partner is found. ComputeCounts and ComputeLabels read a neighbors table of
''' that shape. ComputeCounts must run first, since ComputeLabels takes its start positions from
''' offsets and writes exactly the pairs ComputeCounts counted, in the same order. All arrays are
''' 1-based and passed ByRef, so callers size and own them, while ShiftTable and MaskValue are fixed
''' lookups by site number.
''' </summary>
Module ArrayRoutines
''' <summary>
''' Counts how many adjacency entries each node will get, then turns those counts into start
''' offsets. Each element contributes all 28 pairs of its eight nodes, and each pair adds one to
''' both ends. Sixteen pairs are always counted. The three pairs of side k (nodes k, k+1 and k+4,
''' with side 4 wrapping back to node 1) are counted only when that side is on the boundary or this
''' element has the lower index. offsets needs indices 1 to nodeCount+1.
''' </summary>
Sub ComputeCounts(ByRef nodeCount As Int32, ByRef elementCount As Int32, ByRef connectivity(,) As Int32, ByRef neighbors(,) As Int32, ByRef entryCount As Int32, ByRef offsets() As Int32)
    ' Node and element numbers go through CShort, so each must fit in Int16; a larger value raises
    ' OverflowException.
    Dim n2, n3, n4, n5, n6, n7, n8, nb As Int16
    Dim node, n1, elem As Int16
    ' counts keeps the raw per-node totals while offsets is overwritten with shifted values below.
    Dim counts(nodeCount) As Int16
    entryCount = 0
    ' offsets serves as the counter during the element pass, so it must start at zero;
    ' offsets(nodeCount+1) is not cleared here but is always written later.
    For node = 1 To CShort(nodeCount)
        offsets(node) = 0
    Next node
    For elem = 1 To CShort(elementCount)
        n1 = CShort(connectivity(1, elem))
        n2 = CShort(connectivity(2, elem))
        n3 = CShort(connectivity(3, elem))
        n4 = CShort(connectivity(4, elem))
        n5 = CShort(connectivity(5, elem))
        n6 = CShort(connectivity(6, elem))
        n7 = CShort(connectivity(7, elem))
        n8 = CShort(connectivity(8, elem))
        ' These are the 16 pairs that stay inside one element: the diagonals n1–n3 and n2–n4, and
        ' each of n5 to n8 paired with every node not on its own side. Each line bumps one end of
        ' a pair.
        offsets(n3) = offsets(n3) + 1
        offsets(n1) = offsets(n1) + 1
        offsets(n4) = offsets(n4) + 1
        offsets(n2) = offsets(n2) + 1
        offsets(n5) = offsets(n5) + 1
        offsets(n6) = offsets(n6) + 1
        offsets(n5) = offsets(n5) + 1
        offsets(n3) = offsets(n3) + 1
        offsets(n5) = offsets(n5) + 1
        offsets(n7) = offsets(n7) + 1
        offsets(n5) = offsets(n5) + 1
        offsets(n4) = offsets(n4) + 1
        offsets(n5) = offsets(n5) + 1
        offsets(n8) = offsets(n8) + 1
        offsets(n6) = offsets(n6) + 1
        offsets(n7) = offsets(n7) + 1
        offsets(n6) = offsets(n6) + 1
        offsets(n4) = offsets(n4) + 1
        offsets(n6) = offsets(n6) + 1
        offsets(n8) = offsets(n8) + 1
        offsets(n6) = offsets(n6) + 1
        offsets(n1) = offsets(n1) + 1
        offsets(n7) = offsets(n7) + 1
        offsets(n8) = offsets(n8) + 1
        offsets(n7) = offsets(n7) + 1
        offsets(n1) = offsets(n1) + 1
        offsets(n7) = offsets(n7) + 1
        offsets(n2) = offsets(n2) + 1
        offsets(n8) = offsets(n8) + 1
        offsets(n2) = offsets(n2) + 1
        offsets(n8) = offsets(n8) + 1
        offsets(n3) = offsets(n3) + 1
        ' A neighbor below zero marks a boundary side; otherwise only the lower-indexed element
        ' adds the side's pairs, so a shared side is counted once. Example: elements 3 and 5 share
        ' a side; element 3 sees 3 < 5 and adds them, element 5 sees 5 < 3 false and skips.
        nb = CShort(neighbors(1, elem))
        If nb < 0 Or elem < nb Then
            offsets(n1) = offsets(n1) + 1
            offsets(n2) = offsets(n2) + 1
            offsets(n1) = offsets(n1) + 1
            offsets(n5) = offsets(n5) + 1
            offsets(n2) = offsets(n2) + 1
            offsets(n5) = offsets(n5) + 1
        End If
        nb = CShort(neighbors(2, elem))
        If nb < 0 Or elem < nb Then
            offsets(n2) = offsets(n2) + 1
            offsets(n3) = offsets(n3) + 1
            offsets(n2) = offsets(n2) + 1
            offsets(n6) = offsets(n6) + 1
            offsets(n3) = offsets(n3) + 1
            offsets(n6) = offsets(n6) + 1
        End If
        nb = CShort(neighbors(3, elem))
        If nb < 0 Or elem < nb Then
            offsets(n4) = offsets(n4) + 1
            offsets(n3) = offsets(n3) + 1
            offsets(n7) = offsets(n7) + 1
            offsets(n3) = offsets(n3) + 1
            offsets(n7) = offsets(n7) + 1
            offsets(n4) = offsets(n4) + 1
        End If
        nb = CShort(neighbors(4, elem))
        If nb < 0 Or elem < nb Then
            offsets(n4) = offsets(n4) + 1
            offsets(n1) = offsets(n1) + 1
            offsets(n8) = offsets(n8) + 1
            offsets(n4) = offsets(n4) + 1
            offsets(n8) = offsets(n8) + 1
            offsets(n1) = offsets(n1) + 1
        End If
    Next elem
    ' Raw totals are saved before offsets is rewritten in place.
    For node = 1 To CShort(nodeCount)
        counts(node) = CShort(offsets(node))
    Next node
    ' Shifting the counts one slot right leaves offsets(node) holding the count of node-1, which
    ' the running sum below turns into start positions.
    For node = 2 To CShort(nodeCount + 1)
        offsets(node) = counts(node - 1)
    Next node
    offsets(1) = 1
    ' Example: counts 3, 2, 4 become 1, 3, 2, 4 after the shift and 1, 4, 6, 10 after the running
    ' sum, so node 2 owns entries 4 to 5 and entryCount becomes 9.
    For node = 2 To CShort(nodeCount + 1)
        offsets(node) = offsets(node - 1) + offsets(node)
    Next node
    ' entryCount is the total number of entries, the size adjacency needs from index 1.
    entryCount = offsets(nodeCount + 1) - 1
End Sub
''' <summary>
''' Writes neighbor node numbers into adjacency, each node's entries landing in its run from
''' offsets(node). It must get the same connectivity, neighbors and offsets as ComputeCounts,
''' because the pairs and side tests repeat that routine's exactly and each node's cursor then stops
''' at the next node's start. Any mismatch spills writes into another node's run or past entryCount.
''' </summary>
Sub ComputeLabels(ByRef nodeCount As Int32, ByRef elementCount As Int32, ByRef connectivity(,) As Int32, ByRef neighbors(,) As Int32, ByRef entryCount As Int32, ByRef offsets() As Int32, ByRef adjacency() As Int32)
    Dim n2, n3, n4, n5, n6, n7, n8, nb As Int16
    ' positions is a per-node write cursor, so offsets itself stays intact for callers.
    Dim positions(nodeCount) As Int32
    Dim n1, elem As Int16
    Dim idx As Int32
    ' Slots start at -1, and any slot no write reaches keeps it.
    For idx = 1 To entryCount
        adjacency(idx) = -1
    Next idx
    For idx = 1 To nodeCount
        positions(idx) = offsets(idx)
    Next idx
    For elem = 1 To CShort(elementCount)
        n1 = CShort(connectivity(1, elem))
        n2 = CShort(connectivity(2, elem))
        n3 = CShort(connectivity(3, elem))
        n4 = CShort(connectivity(4, elem))
        n5 = CShort(connectivity(5, elem))
        n6 = CShort(connectivity(6, elem))
        n7 = CShort(connectivity(7, elem))
        n8 = CShort(connectivity(8, elem))
        ' Each pair is written in both directions, and each write advances the owning node's
        ' cursor. Within a run, entries follow element order, then the pair order below.
        adjacency(positions(n1)) = n3
        positions(n1) = positions(n1) + 1
        adjacency(positions(n3)) = n1
        positions(n3) = positions(n3) + 1
        adjacency(positions(n2)) = n4
        positions(n2) = positions(n2) + 1
        adjacency(positions(n4)) = n2
        positions(n4) = positions(n4) + 1
        adjacency(positions(n5)) = n6
        positions(n5) = positions(n5) + 1
        adjacency(positions(n6)) = n5
        positions(n6) = positions(n6) + 1
        adjacency(positions(n5)) = n3
        positions(n5) = positions(n5) + 1
        adjacency(positions(n3)) = n5
        positions(n3) = positions(n3) + 1
        adjacency(positions(n5)) = n7
        positions(n5) = positions(n5) + 1
        adjacency(positions(n7)) = n5
        positions(n7) = positions(n7) + 1
        adjacency(positions(n5)) = n4
        positions(n5) = positions(n5) + 1
        adjacency(positions(n4)) = n5
        positions(n4) = positions(n4) + 1
        adjacency(positions(n5)) = n8
        positions(n5) = positions(n5) + 1
        adjacency(positions(n8)) = n5
        positions(n8) = positions(n8) + 1
        adjacency(positions(n6)) = n7
        positions(n6) = positions(n6) + 1
        adjacency(positions(n7)) = n6
        positions(n7) = positions(n7) + 1
        adjacency(positions(n6)) = n4
        positions(n6) = positions(n6) + 1
        adjacency(positions(n4)) = n6
        positions(n4) = positions(n4) + 1
        adjacency(positions(n6)) = n8
        positions(n6) = positions(n6) + 1
        adjacency(positions(n8)) = n6
        positions(n8) = positions(n8) + 1
        adjacency(positions(n6)) = n1
        positions(n6) = positions(n6) + 1
        adjacency(positions(n1)) = n6
        positions(n1) = positions(n1) + 1
        adjacency(positions(n7)) = n8
        positions(n7) = positions(n7) + 1
        adjacency(positions(n8)) = n7
        positions(n8) = positions(n8) + 1
        adjacency(positions(n7)) = n1
        positions(n7) = positions(n7) + 1
        adjacency(positions(n1)) = n7
        positions(n1) = positions(n1) + 1
        adjacency(positions(n7)) = n2
        positions(n7) = positions(n7) + 1
        adjacency(positions(n2)) = n7
        positions(n2) = positions(n2) + 1
        adjacency(positions(n8)) = n2
        positions(n8) = positions(n8) + 1
        adjacency(positions(n2)) = n8
        positions(n2) = positions(n2) + 1
        adjacency(positions(n8)) = n3
        positions(n8) = positions(n8) + 1
        adjacency(positions(n3)) = n8
        positions(n3) = positions(n3) + 1
        ' This is the same boundary-or-lower-index test as in ComputeCounts, so each shared side's
        ' three pairs are stored once, by the element with the smaller index.
        nb = CShort(neighbors(1, elem))
        If nb < 0 Or elem < nb Then
            adjacency(positions(n1)) = n2
            positions(n1) = positions(n1) + 1
            adjacency(positions(n2)) = n1
            positions(n2) = positions(n2) + 1
            adjacency(positions(n1)) = n5
            positions(n1) = positions(n1) + 1
            adjacency(positions(n5)) = n1
            positions(n5) = positions(n5) + 1
            adjacency(positions(n2)) = n5
            positions(n2) = positions(n2) + 1
            adjacency(positions(n5)) = n2
            positions(n5) = positions(n5) + 1
        End If
        nb = CShort(neighbors(2, elem))
        If nb < 0 Or elem < nb Then
            adjacency(positions(n2)) = n3
            positions(n2) = positions(n2) + 1
            adjacency(positions(n3)) = n2
            positions(n3) = positions(n3) + 1
            adjacency(positions(n2)) = n6
            positions(n2) = positions(n2) + 1
            adjacency(positions(n6)) = n2
            positions(n6) = positions(n6) + 1
            adjacency(positions(n3)) = n6
            positions(n3) = positions(n3) + 1
            adjacency(positions(n6)) = n3
            positions(n6) = positions(n6) + 1
        End If
        nb = CShort(neighbors(3, elem))
        If nb < 0 Or elem < nb Then
            adjacency(positions(n4)) = n3
            positions(n4) = positions(n4) + 1
            adjacency(positions(n3)) = n4
            positions(n3) = positions(n3) + 1
            adjacency(positions(n7)) = n3
            positions(n7) = positions(n7) + 1
            adjacency(positions(n3)) = n7
            positions(n3) = positions(n3) + 1
            adjacency(positions(n7)) = n4
            positions(n7) = positions(n7) + 1
            adjacency(positions(n4)) = n7
            positions(n4) = positions(n4) + 1
        End If
        nb = CShort(neighbors(4, elem))
        If nb < 0 Or elem < nb Then
            adjacency(positions(n4)) = n1
            positions(n4) = positions(n4) + 1
            adjacency(positions(n1)) = n4
            positions(n1) = positions(n1) + 1
            adjacency(positions(n8)) = n4
            positions(n8) = positions(n8) + 1
            adjacency(positions(n4)) = n8
            positions(n4) = positions(n4) + 1
            adjacency(positions(n8)) = n1
            positions(n8) = positions(n8) + 1
            adjacency(positions(n1)) = n8
            positions(n1) = positions(n1) + 1
        End If
    Next elem
End Sub
''' <summary>
''' Fills neighbors(side, elem) with the element across each side, or -1. Side k joins corner nodes
''' k and k+1, and side 4 joins nodes 4 and 1; only rows 1 to 4 of elementNodes are read. Each side
''' becomes a row (smaller node, larger node, side, element). After sorting, equal node pairs that
''' sit next to each other are linked in both directions.
''' </summary>
Sub BuildPairTable(ByRef elementCount As Int32, ByRef elementNodes(,) As Int32, ByRef neighbors(,) As Int32)
    Dim n1 As Int16
    Dim pos As Int32
    Dim n2, n3, n4 As Int16
    ' Row 4*(elem-1)+side holds that side of element elem; index 0 of each dimension is unused.
    Dim edges(4 * elementCount, 4) As Int32
    Dim side1, side2 As Int16
    Dim elem As Int32
    Dim elem1, elem2 As Int16
    Dim side, col As Int16
    For elem = 1 To elementCount
        n1 = CShort(elementNodes(1, elem))
        n2 = CShort(elementNodes(2, elem))
        n3 = CShort(elementNodes(3, elem))
        n4 = CShort(elementNodes(4, elem))

        ' Storing the smaller node first makes the key independent of the direction each element
        ' lists its corners in, so a side walked 2→7 by one element and 7→2 by its neighbor gives
        ' the same key (2, 7).
        If n1 < n2 Then
            edges(4 * (elem - 1) + 1, 1) = n1
            edges(4 * (elem - 1) + 1, 2) = n2
            edges(4 * (elem - 1) + 1, 3) = 1
            edges(4 * (elem - 1) + 1, 4) = elem
        Else
            edges(4 * (elem - 1) + 1, 1) = n2
            edges(4 * (elem - 1) + 1, 2) = n1
            edges(4 * (elem - 1) + 1, 3) = 1
            edges(4 * (elem - 1) + 1, 4) = elem
        End If

        If n2 < n3 Then
            edges(4 * (elem - 1) + 2, 1) = n2
            edges(4 * (elem - 1) + 2, 2) = n3
            edges(4 * (elem - 1) + 2, 3) = 2
            edges(4 * (elem - 1) + 2, 4) = elem
        Else
            edges(4 * (elem - 1) + 2, 1) = n3
            edges(4 * (elem - 1) + 2, 2) = n2
            edges(4 * (elem - 1) + 2, 3) = 2
            edges(4 * (elem - 1) + 2, 4) = elem
        End If

        If n3 < n4 Then
            edges(4 * (elem - 1) + 3, 1) = n3
            edges(4 * (elem - 1) + 3, 2) = n4
            edges(4 * (elem - 1) + 3, 3) = 3
            edges(4 * (elem - 1) + 3, 4) = elem
        Else
            edges(4 * (elem - 1) + 3, 1) = n4
            edges(4 * (elem - 1) + 3, 2) = n3
            edges(4 * (elem - 1) + 3, 3) = 3
            edges(4 * (elem - 1) + 3, 4) = elem
        End If

        If n1 < n4 Then
            edges(4 * (elem - 1) + 4, 1) = n1
            edges(4 * (elem - 1) + 4, 2) = n4
            edges(4 * (elem - 1) + 4, 3) = 4
            edges(4 * (elem - 1) + 4, 4) = elem
        Else
            edges(4 * (elem - 1) + 4, 1) = n4
            edges(4 * (elem - 1) + 4, 2) = n1
            edges(4 * (elem - 1) + 4, 3) = 4
            edges(4 * (elem - 1) + 4, 4) = elem
        End If
    Next elem

    ' The pairing scan finds matches only between adjacent rows, so it depends on SortRows leaving
    ' rows with equal first two columns next to each other.
    NodeRenumbering.SortRows(4 * elementCount, 4, edges)

    ' Every side starts as boundary, and only matched sides are overwritten.
    For side = 1 To 4
        For col = 1 To CShort(elementCount)
            neighbors(side, col) = -1
        Next col
    Next side

    pos = 1
    ' The loop stops before the last row because each test reads row pos+1.
    While 4 * elementCount > pos
        ' When the key differs from the next row's, this row has no partner there, and the scan
        ' moves on by one.
        If edges(pos, 1) <> edges(pos + 1, 1) Or edges(pos, 2) <> edges(pos + 1, 2) Then
            pos = pos + 1
        Else
            ' Example: rows (4, 7, 2, 3) and (4, 7, 4, 5) give neighbors(2, 3) = 5 and
            ' neighbors(4, 5) = 3.
            side1 = CShort(edges(pos, 3))
            elem1 = CShort(edges(pos, 4))
            side2 = CShort(edges(pos + 1, 3))
            elem2 = CShort(edges(pos + 1, 4))
            neighbors(side1, elem1) = elem2
            neighbors(side2, elem2) = elem1
            ' Both matched rows are consumed. If a key occurs three times, the third row is left
            ' unmatched and its side stays -1.
            pos = pos + 2
        End If
    End While
End Sub
' Control-flow keys of the state machines in Triangulator.Contours (see ControlFlowKeys.vb).
Function ShiftTable(ByVal site As Int32) As Int32
    ' Returns the value listed for a site; any other site falls out of the Select, and the
    ' function returns 0, the Int32 default.
    Select Case site
        Case 152 : Return -8
        Case 163 : Return 15
    End Select
End Function
Function MaskValue(ByVal site As Int32) As Int32
    ' Same lookup shape as ShiftTable, with two listed sites and 0 for every other.
    Select Case site
        Case 183 : Return -28
        Case 187 : Return 26
    End Select
End Function
End Module
