' Processes a mesh whose nodes, links and faces are stored as columns of shared arrays, chained
' into circular lists through row 3. ExploreBranches traces each contour, then picks nodes whose
' weight passes Center + Tolerance. For each one, VisitNode copies the node's ring into scratch
' arrays, runs TraceHull, InsertPoint, TraceBoundary and FindBestSplit, and returns the nodes that
' UpdateLinks then joins to it. BuildIndexTable pairs face edges through the LookupEdge hash table
' to record neighbouring faces. ComputeSubtreeSums flattens boundary cycles for BuildSegments, and
' NormalizeWeights uses SiftUp and SiftDown as a max-heap to grade sizes into spacings; every
' routine stops on a nonzero ErrorCode.
Partial Friend Class Triangulator

    ''' <summary>
    ''' Returns in rightNode and leftNode the nodes to join to startNode, found by a split search
    ''' over its ring; leftNode 0 means no left choice, and a failing check or call sets ErrorCode
    ''' and returns early; intWork is addressed relative to intOffset, realWork from index 1.
    ''' </summary>
    Public Sub VisitNode(ByRef startNode As Integer,
                         ByRef scale As Double,
                         ByRef limit As Double,
                         ByRef nodeTotal As Integer,
                         ByRef edgeTotal As Integer,
                         ByRef faceTotal As Integer,
                         ByRef pointTotal As Integer,
                         ByRef intCapacity As Integer,
                         ByRef realCapacity As Integer,
                         ByRef coords As Double(,),
                         ByRef links As Integer(,),
                         ByRef weights As Double(),
                         ByRef rightNode As Integer,
                         ByRef leftNode As Integer,
                         ByRef intWork As Integer(),
                         intOffset As Integer,
                         ByRef realWork As Double())

        Dim hullSize As Integer = 0
        Dim leftIndex As Integer = 0
        Dim rightIndex As Integer = 0
        Dim boundaryCount As Integer = 0
        Dim insertedCount As Integer = 0
        Dim bestValue As Double = 0
        Dim xFirst, yFirst As Integer
        Dim firstRow As Integer = 1
        Dim nextRow As Integer = 3
        Dim ringSize As Integer = 0
        Dim vertex, boundaryStart, index, baseIndex, mapIndex, pointCount, yStart, xStart As Integer
        Dim current As Integer = startNode

        ' Counts the ring members other than startNode by following row 3 until the walk comes
        ' back to startNode, so the list must be circular.
        Do
            current = links(nextRow, current)
            If current = startNode Then Exit Do
            ringSize += 1
        Loop

        ' Point budget is the ring size plus the whole steps of weight/scale, e.g. a ring of 6
        ' with weight 2.5 and scale 1 gives 8.
        pointCount = CInt(ringSize + Int(weights(startNode) / scale))
        ' Row 1 of startNode gives the vertex whose coordinates act as the centre for every
        ' geometric call below.
        vertex = links(firstRow, startNode)

        Dim insertStart, splitStart, boundaryX, boundaryY As Integer
        Dim centerX As Double = coords(1, vertex)
        Dim centerY As Double = coords(2, vertex)

        ' Integer scratch holds the index list (pointCount) and the ring map (ringSize) side by
        ' side; ErrorCode 6 reports the integer scratch too small, 7 the real scratch for x and y.
        If pointCount + ringSize > intCapacity Then
            ErrorCode = 6
            Return
        End If
        If pointCount + pointCount > realCapacity Then
            ErrorCode = 7
            Return
        End If

        ' Layout: indices from the geometric calls go to intWork from base, the map from ring
        ' position to ring node from mapIndex; realWork keeps x from 1 and y pointCount slots
        ' later.
        baseIndex = 1
        mapIndex = baseIndex + pointCount
        xStart = 1
        yStart = xStart + pointCount
        current = links(nextRow, startNode)

        ' Ring positions are zero-based, so the node at position k is stored at mapIndex + k.
        For index = 0 To ringSize - 1
            vertex = links(firstRow, current)
            realWork(xStart + index) = coords(1, vertex)
            realWork(yStart + index) = coords(2, vertex)
            intWork(intOffset + mapIndex + index) = current
            current = links(nextRow, current)
        Next

        xFirst = xStart
        yFirst = yStart
        ' TraceHull receives ringSize - 1 as its count and writes hullSize and an index list at
        ' base.
        TraceHull(centerX, centerY, ringSize - 1, realWork, xFirst, realWork, yFirst, hullSize, intWork, intOffset + baseIndex)

        If ErrorCode = 0 Then
            ' Re-budgets with the hull in place of the ring, e.g. 8 - 6 + 4 + 1 = 7 for a hull of
            ' 4; inserted values start after the y block so the two don't overlap.
            pointCount = pointCount - ringSize + hullSize + 1
            insertStart = yStart + pointCount
            If insertStart + pointCount - 1 > realCapacity Then
                ErrorCode = 7
                Return
            End If

            InsertPoint(scale, centerX, centerY, hullSize, realWork, xFirst + 1, realWork, yFirst + 1, intWork, intOffset + baseIndex, pointCount - 1, insertedCount, realWork, insertStart + 1)
            ' The slot after the inserted values carries the weight of startNode.
            realWork(insertStart + insertedCount) = weights(startNode)

            ' Turns ring positions back into node numbers through the map while keeping the sign:
            ' 2 becomes the node at position 2, and -3 becomes minus the node at position 2,
            ' because a negative entry -k refers to position k - 1.
            For index = baseIndex To baseIndex + insertedCount
                vertex = intWork(intOffset + index)
                If vertex >= 0 Then
                    intWork(intOffset + index) = intWork(intOffset + mapIndex + vertex)
                Else
                    intWork(intOffset + index) = 0 - intWork(intOffset + mapIndex - vertex - 1)
                End If
            Next

            ' Boundary indices follow the index list in intWork; boundary x and y follow the
            ' inserted values in realWork, each block insertedCount + 1 long.
            boundaryStart = baseIndex + insertedCount + 1
            boundaryX = insertStart + insertedCount + 1
            boundaryY = boundaryX + insertedCount + 1
            If boundaryStart + insertedCount > intCapacity Then
                ErrorCode = 6
                Return
            End If
            If boundaryY + insertedCount > realCapacity Then
                ErrorCode = 7
                Return
            End If

            TraceBoundary(centerX, centerY, insertedCount, realWork, xFirst + 1, realWork, yFirst + 1, boundaryCount, intWork, intOffset + boundaryStart, realWork, boundaryX + 1, realWork, boundaryY + 1)

            If ErrorCode = 0 Then
                ' FindBestSplit reuses the boundary x block as scratch from splitStart + 1.
                splitStart = boundaryX
                ' Drops a trailing boundary entry equal to insertedCount and a leading entry of 0,
                ' so only inner positions reach FindBestSplit.
                If intWork(intOffset + boundaryStart + boundaryCount) = insertedCount Then
                    boundaryCount -= 1
                End If
                If intWork(intOffset + boundaryStart) = 0 Then
                    boundaryStart += 1
                    boundaryCount -= 1
                End If

                ' FindBestSplit gets twice limit and returns bestValue with the chosen right and
                ' left positions.
                FindBestSplit(limit + limit, centerX, centerY, insertedCount, realWork, xFirst + 1, realWork, yFirst + 1, intWork, intOffset + baseIndex, realWork, insertStart + 1, boundaryCount, intWork, intOffset + boundaryStart, coords, links, weights, bestValue, rightIndex, leftIndex, realWork, splitStart + 1)

                ' When the boundary candidates score under limit, the search reruns over the
                ' positions 1 .. insertedCount - 1, listed after the index list, with
                ' insertedCount - 2 passed as the count.
                If bestValue < limit Then
                    mapIndex = baseIndex + insertedCount + 1
                    For index = 1 To insertedCount - 1
                        intWork(intOffset + mapIndex + index - 1) = index
                    Next
                    FindBestSplit(limit + limit, centerX, centerY, insertedCount, realWork, xFirst + 1, realWork, yFirst + 1, intWork, intOffset + baseIndex, realWork, insertStart + 1, insertedCount - 2, intWork, intOffset + mapIndex, coords, links, weights, bestValue, rightIndex, leftIndex, realWork, splitStart + 1)
                End If

                ' A left position of -1 means no left node; a negative entry hands RelaxEdges the
                ' coordinates at that position and the negated entry to set the node, while a
                ' positive entry is already a node.
                If leftIndex = -1 Then
                    leftNode = 0
                ElseIf intWork(intOffset + baseIndex + leftIndex) < 0 Then
                    RelaxEdges(realWork(xStart + leftIndex), realWork(yStart + leftIndex), -intWork(intOffset + baseIndex + leftIndex), nodeTotal, edgeTotal, faceTotal, pointTotal, coords, links, weights, leftNode)
                    If ErrorCode <> 0 Then Return
                Else
                    leftNode = intWork(intOffset + baseIndex + leftIndex)
                End If

                ' The right position is used without a -1 check, so FindBestSplit has to return a
                ' real right position.
                If intWork(intOffset + baseIndex + rightIndex) < 0 Then
                    RelaxEdges(realWork(xStart + rightIndex), realWork(yStart + rightIndex), -intWork(intOffset + baseIndex + rightIndex), nodeTotal, edgeTotal, faceTotal, pointTotal, coords, links, weights, rightNode)
                Else
                    rightNode = intWork(intOffset + baseIndex + rightIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Traces every contour, then visits candidate nodes and finally sweeps the cells, linking each
    ''' visited node to the nodes VisitNode returns through UpdateLinks, and returns at the first
    ''' nonzero ErrorCode.
    ''' </summary>
    Public Sub ExploreBranches(ByRef scale As Double,
                               ByRef limit As Double,
                               ByRef nodeTotal As Integer,
                               ByRef cellCount As Integer,
                               ByRef edgeTotal As Integer,
                               ByRef contourCount As Integer,
                               ByRef branchCount As Integer,
                               ByRef faceTotal As Integer,
                               ByRef cellCapacity As Integer,
                               ByRef pointTotal As Integer,
                               ByRef intCapacity As Integer,
                               ByRef realCapacity As Integer,
                               ByRef nodes As Integer(),
                               ByRef coords As Double(,),
                               ByRef cellIndex As Integer(),
                               ByRef cellFirst As Integer(),
                               ByRef links As Integer(,),
                               ByRef weights As Double(),
                               ByRef intWork As Integer(),
                               intOffset As Integer,
                               ByRef realWork As Double())

        Dim rightNode As Integer = 0
        Dim index As Integer = 0
        Dim leftNode As Integer = 0
        Dim nextMatch As Boolean = False
        Dim nodeRow As Integer = 2
        Dim nextRow As Integer = 3
        Dim faceRow As Integer = 4
        ' Center and Tolerance are class members; the first pass takes weights strictly above this
        ' threshold, the cell sweep weights at or above it.
        Dim threshold As Double = Center + Tolerance
        Dim cell, nextNode, node, scanStart As Integer
        Dim currentMatch, found As Boolean

        ' The first contourCount entries of nodes are contour starts.
        For index = 1 To contourCount
            TraceContour(nodes(index), scale, limit, nodeTotal, edgeTotal, faceTotal, pointTotal, intCapacity, realCapacity, coords, cellFirst, links, weights, intWork, intOffset, realWork)
            If ErrorCode <> 0 Then Return
        Next

        ' The next contourCount + branchCount entries are candidates; one at or below threshold is
        ' skipped.
        For index = contourCount + 1 To contourCount + contourCount + branchCount
            node = nodes(index)
            If weights(node) > threshold Then
                VisitNode(node, scale, limit, nodeTotal, edgeTotal, faceTotal, pointTotal, intCapacity, realCapacity, coords, links, weights, rightNode, leftNode, intWork, intOffset, realWork)
                If ErrorCode <> 0 Then Return
                UpdateLinks(node, rightNode, cellCount, edgeTotal, cellCapacity, pointTotal, coords, cellIndex, cellFirst, links, weights)
                If ErrorCode <> 0 Then Return
                ' A second link is made only when VisitNode reports a positive left node.
                If leftNode > 0 Then
                    UpdateLinks(node, leftNode, cellCount, edgeTotal, cellCapacity, pointTotal, coords, cellIndex, cellFirst, links, weights)
                End If
                If ErrorCode <> 0 Then Return
            End If
        Next

        ' The loop test rereads cellCount, which UpdateLinks receives ByRef, so any cells it adds
        ' are swept too; a cell advances only once no more nodes are found in it, since each visit
        ' can change its ring.
        If branchCount <> 0 Then
            cell = 1
            Do While cell <= cellCount
                index = cellFirst(cell)
                ' Looks for a ring entry whose face (row 4) belongs to this cell by row 2; a full
                ' turn without one moves on to the next cell.
                While links(nodeRow, links(faceRow, index)) <> cell
                    index = links(nextRow, index)
                    If index = cellFirst(cell) Then
                        cell += 1
                        Continue Do
                    End If
                End While

                ' Walks the ring once from that entry for a node whose own entry and the one
                ' before it both belong to the cell and whose weight reaches threshold.
                currentMatch = True
                scanStart = index
                found = False
                Do
                    nextNode = links(nextRow, index)
                    If links(nodeRow, links(faceRow, nextNode)) <> cell Then
                        nextMatch = False
                    Else
                        nextMatch = True
                    End If
                    If currentMatch AndAlso nextMatch AndAlso weights(nextNode) >= threshold Then
                        found = True
                        Exit Do
                    End If
                    If nextNode = scanStart Then Exit Do
                    index = nextNode
                    currentMatch = nextMatch
                Loop
                If Not found Then
                    cell += 1
                    Continue Do
                End If

                node = nextNode
                VisitNode(node, scale, limit, nodeTotal, edgeTotal, faceTotal, pointTotal, intCapacity, realCapacity, coords, links, weights, rightNode, leftNode, intWork, intOffset, realWork)
                ' Errors end the sweep with Exit Do, leaving ErrorCode set for the caller.
                If ErrorCode <> 0 Then Exit Do
                UpdateLinks(node, rightNode, cellCount, edgeTotal, cellCapacity, pointTotal, coords, cellIndex, cellFirst, links, weights)
                If ErrorCode <> 0 Then Exit Do
                If leftNode > 0 Then
                    UpdateLinks(node, leftNode, cellCount, edgeTotal, cellCapacity, pointTotal, coords, cellIndex, cellFirst, links, weights)
                End If
                If ErrorCode <> 0 Then Exit Do
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Fills neighbours(corner, face) with the face sharing the edge that starts at that corner, or
    ''' 0 where no other face shares it, by pairing equal edges through LookupEdge.
    ''' </summary>
    Public Sub BuildIndexTable(ByRef tableSize As Integer,
                               ByRef faceCount As Integer,
                               ByRef faces As Integer(,),
                               ByRef neighbours As Integer(,),
                               ByRef bucketCount As Integer,
                               ByRef capacity As Integer,
                               ByRef buckets As Integer(),
                               ByRef entries As Integer(,))

        Dim index As Integer = 0
        Dim corner As Integer = 0
        Dim freeList As Integer = 0
        Dim entryCount As Integer = 0
        Dim match As Integer = 0
        Dim face, cornerIndex, baseKey, key As Integer
        ' nextCorner maps corners 1, 2 and 3 to the corner that closes each edge: 2, 3, 1.
        Dim nextCorner As Integer() = New Integer(3) {}

        nextCorner(1) = 2
        nextCorner(2) = 3
        nextCorner(3) = 1
        freeList = 0
        entryCount = 0

        ' Buckets must start empty because LookupEdge treats 0 as the end of a chain; entries are
        ' reused from index 1 since entryCount restarts at 0.
        For index = 0 To bucketCount - 1
            buckets(index) = 0
        Next

        For index = 1 To faceCount
            ' Packs face and corner into one key: face 5, corner 2 gives 16, and 16 \ 3 = 5 with
            ' 16 Mod 3 + 1 = 2 decodes it below. Keys are at least 3, so a match of 0 can only
            ' mean no partner.
            baseKey = index * 3
            For cornerIndex = 1 To 3
                key = baseKey + cornerIndex - 1
                ' LookupEdge's n parameter receives tableSize and its own tableSize receives
                ' bucketCount.
                LookupEdge(faces(cornerIndex, index), faces(nextCorner(cornerIndex), index), key, tableSize, bucketCount, capacity, freeList, entryCount, buckets, entries, match)
                If ErrorCode <> 0 Then Return
                If match > 0 Then
                    face = match \ 3
                    corner = match Mod 3 + 1
                    neighbours(corner, face) = index
                    neighbours(cornerIndex, index) = face
                End If
            Next
        Next

        ' Entries whose pair was completed sit on the free list; zeroing their row 1 marks them,
        ' so the next loop sees only edges met once, which relies on node numbers being nonzero.
        Do While freeList <> 0
            entries(1, freeList) = 0
            freeList = entries(4, freeList)
        Loop

        ' Each edge left in the table has no partner face, so its corner gets neighbour 0.
        For index = 1 To entryCount
            If entries(1, index) <> 0 Then
                face = entries(3, index) \ 3
                corner = entries(3, index) Mod 3 + 1
                neighbours(corner, face) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hash table of edges for BuildIndexTable. The key of (a, b) is (min*n + max) Mod tableSize, the
    ''' bucket heads are heads(0 .. tableSize - 1), and each entry is a column of entries: rows 1 and 2
    ''' the end nodes (smaller first), row 3 the value, row 4 the next entry in the chain. A found edge
    ''' returns its value in match and its entry goes onto the free list (row 4, head freeHead). An
    ''' edge not found is stored, from the free list or else at last + 1, and match is 0. ErrorCode 1
    ''' means the table is full.
    ''' </summary>
    Public Sub LookupEdge(ByRef a As Integer, ByRef b As Integer, ByRef value As Integer, ByRef n As Integer, ByRef tableSize As Integer,
                          ByRef capacity As Integer, ByRef freeHead As Integer, ByRef last As Integer, ByRef heads As Integer(),
                          ByRef entries As Integer(,), ByRef match As Integer)

        Dim low, high, bucket, entry, previous As Integer

        If a < b Then
            low = a
            high = b
        Else
            low = b
            high = a
        End If
        ' Ordering the ends makes (a, b) and (b, a) hash alike, e.g. n = 10, tableSize = 7 and
        ' edge (4, 2) give (2*10 + 4) Mod 7 = 3.
        bucket = (low * n + high) Mod tableSize
        previous = 0
        entry = heads(bucket)

        Do While entry <> 0
            If entries(1, entry) = low And entries(2, entry) = high Then
                ' The pair is complete, so the entry leaves its chain for the free list.
                match = entries(3, entry)
                ' Unlinks the entry by patching either the bucket head or row 4 of the previous
                ' entry.
                If previous = 0 Then
                    heads(bucket) = entries(4, entry)
                Else
                    entries(4, previous) = entries(4, entry)
                End If
                entries(4, entry) = freeHead
                freeHead = entry
                Return
            End If
            previous = entry
            entry = entries(4, entry)
        Loop

        ' Freed entries are reused before the array grows; last counts the entries ever used and
        ' capacity bounds it.
        If freeHead <> 0 Then
            entry = freeHead
            freeHead = entries(4, freeHead)
        Else
            If last >= capacity Then
                ErrorCode = 1
                Return
            End If
            last += 1
            entry = last
        End If
        entries(1, entry) = low
        entries(2, entry) = high
        entries(3, entry) = value
        ' The new entry is pushed onto the front of its chain.
        entries(4, entry) = heads(bucket)
        heads(bucket) = entry
        match = 0
    End Sub

    ''' <summary>
    ''' After SubdivideBoundary, flattens each cycle into scratch: coordinates of nodes weighing
    ''' less than Center - Tolerance, and each node's vertex followed by its chain vertices, both
    ''' closed by repeating the first item; BuildSegments then works on them, and cycleSegment
    ''' records the cycle's first segment index.
    ''' </summary>
    Public Sub ComputeSubtreeSums(ByRef nodeTotal As Integer,
                                  ByRef cycleCount As Integer,
                                  ByRef edgeTotal As Integer,
                                  ByRef faceTotal As Integer,
                                  ByRef pointTotal As Integer,
                                  ByRef intCapacity As Integer,
                                  ByRef realCapacity As Integer,
                                  ByRef cycleValues As Double(),
                                  ByRef coords As Double(,),
                                  ByRef cycleFirst As Integer(),
                                  ByRef links As Integer(,),
                                  ByRef weights As Double(),
                                  ByRef segmentCount As Integer,
                                  ByRef segments As Integer(,),
                                  ByRef chainStart As Integer(),
                                  ByRef chainLength As Integer(),
                                  ByRef cycleSegment As Integer(),
                                  ByRef intWork As Integer(),
                                  ByRef realWork As Double(),
                                  ByRef segmentLinks As Integer(,))

        Dim nodeRow As Integer = 1
        Dim nextRow As Integer = 3
        Dim threshold As Double
        Dim xCount, linkCount, vertex, position, node, cycle, lowCount, yCount As Integer

        segmentCount = 0
        threshold = Center - Tolerance
        SubdivideBoundary(nodeTotal, cycleCount, edgeTotal, faceTotal, cycleValues, coords, cycleFirst, links, chainStart, chainLength)

        If ErrorCode = 0 Then
            For cycle = 1 To cycleCount
                lowCount = 0
                linkCount = 0
                node = cycleFirst(cycle)
                ' linkCount counts each node's vertex plus the abs(chainLength) chain vertices it
                ' adds.
                Do
                    If weights(node) < threshold Then
                        lowCount += 1
                    End If
                    linkCount = linkCount + 1 + Math.Abs(chainLength(node))
                    node = links(nextRow, node)
                Loop While node <> cycleFirst(cycle)

                ' The integer list fills 1 .. linkCount + 1 and the real blocks 1 .. 2*lowCount +
                ' 2, counting the closing copies.
                If linkCount + 1 > intCapacity Then
                    ErrorCode = 6
                    Return
                End If
                If 2 * lowCount + 2 > realCapacity Then
                    ErrorCode = 7
                    Return
                End If

                xCount = 1
                ' y values start after the x block of lowCount + 1 slots, e.g. lowCount 3 puts x
                ' in 1..4 and y in 5..8.
                yCount = xCount + lowCount + 1
                position = 1
                Do
                    vertex = links(nodeRow, node)
                    If weights(node) < threshold Then
                        realWork(xCount) = coords(1, vertex)
                        realWork(yCount) = coords(2, vertex)
                        xCount += 1
                        yCount += 1
                    End If
                    intWork(position) = vertex
                    position += 1
                    ' A positive length lists the chain forward from chainStart and a negative one
                    ' backward, e.g. start 10 and length -3 give 12, 11, 10; a length of 0 runs
                    ' the backward loop from chainStart - 1 to chainStart with Step -1, which adds
                    ' nothing.
                    If chainLength(node) > 0 Then
                        For vertex = chainStart(node) To chainStart(node) + chainLength(node) - 1
                            intWork(position) = vertex
                            position += 1
                        Next
                    Else
                        For vertex = chainStart(node) - chainLength(node) - 1 To chainStart(node) Step -1
                            intWork(position) = vertex
                            position += 1
                        Next
                    End If
                    node = links(nextRow, node)
                Loop While node <> cycleFirst(cycle)

                ' Closes both lists by repeating the first x, the first y at lowCount + 2 and the
                ' first vertex.
                realWork(xCount) = realWork(1)
                realWork(yCount) = realWork(lowCount + 2)
                intWork(position) = intWork(1)
                xCount = 1
                yCount = xCount + lowCount + 1
                position = 1
                cycleSegment(cycle) = segmentCount + 1

                ' BuildSegments gets the remaining capacities and scratch that starts after the
                ' used integer and real blocks, so it doesn't overwrite the lists it reads.
                BuildSegments(lowCount, realWork, xCount, realWork, yCount, cycleValues(cycle), linkCount, intWork, position, 2, nodeTotal, segmentCount, faceTotal, pointTotal, intCapacity - linkCount - 1, realCapacity - 2 * lowCount - 2, coords, segments, intWork, linkCount + 2, realWork, 2 * lowCount + 3, segmentLinks)
                If ErrorCode <> 0 Then Return
            Next
        End If
    End Sub

    ''' <summary>
    ''' Grades sizes so each node reaches at least a quarter of the size of any larger node whose
    ''' link ring lists it, then scales them against areas and derives a spacing for each node.
    ''' </summary>
    Public Sub NormalizeWeights(ByRef total As Integer,
                                ByRef count As Integer,
                                ByRef firstLink As Integer(),
                                ByRef links As Integer(,),
                                ByRef areas As Double(),
                                ByRef sizes As Double(),
                                ByRef spacing As Double(),
                                ByRef heap As Integer(),
                                ByRef heapPos As Integer(),
                                posOffset As Integer)

        Dim nodeRow As Integer = 2
        Dim nextRow As Integer = 3
        Dim faceRow As Integer = 4
        Dim index As Integer = 0
        Dim factor As Double = 0.25
        Dim position, top, neighbour, last As Integer
        Dim sum As Double

        ' heapPos of item i lives at i + posOffset - 1, and each heap move updates it so heap and
        ' heapPos stay inverse.
        For index = 1 To count
            heap(index) = index
            heapPos(index + posOffset - 1) = index
        Next

        ' Builds a max-heap on sizes bottom-up; SiftUp here moves an item toward the leaves.
        For position = CInt(Int(count / 2)) To 1 Step -1
            SiftUp(position, count, sizes, heap, heapPos, posOffset)
        Next

        ' Extracts items largest first; each lifts its linked neighbours to at least a quarter of
        ' its size, e.g. 8 lifts a neighbour of 1 to 2, and SiftDown moves the lifted item toward
        ' the root. With positive sizes an extracted neighbour is already at least as large as
        ' top, so only items still in the heap change, and the last item needs no turn.
        For last = count To 2 Step -1
            top = heap(1)
            heap(1) = heap(last)
            heapPos(heap(1) + posOffset - 1) = 1
            SiftUp(1, last - 1, sizes, heap, heapPos, posOffset)

            ' Walks top's circular link list by row 3; row 4 gives a linked entry, with 0 or less
            ' meaning none, and its row 2 is the neighbour.
            index = firstLink(top)
            Do
                neighbour = links(faceRow, index)
                If neighbour > 0 Then
                    neighbour = links(nodeRow, neighbour)
                    If sizes(neighbour) < sizes(top) * factor Then
                        sizes(neighbour) = sizes(top) * factor
                        SiftDown(heapPos(neighbour + posOffset - 1), sizes, heap, heapPos, posOffset)
                    End If
                End If
                index = links(nextRow, index)
            Loop While index <> firstLink(top)
        Next

        ' Scales sizes so that the sum of size times area is 1; spacing is then sqrt(2 / (total *
        ' size)), e.g. total 100 and size 0.02 give 1.
        sum = 0
        For index = 1 To count
            sum += sizes(index) * areas(index)
        Next

        For index = 1 To count
            sizes(index) = sizes(index) / sum
            spacing(index) = Math.Sqrt(2 / (total * sizes(index)))
        Next
    End Sub

    ''' <summary>
    ''' Moves the item at start toward the root while its key exceeds its parent's, shifting each
    ''' parent down and updating heapPos; an equal key stops it.
    ''' </summary>
    Public Sub SiftDown(ByRef start As Integer,
                        ByRef keys As Double(),
                        ByRef heap As Integer(),
                        ByRef heapPos As Integer(),
                        posOffset As Integer)

        Dim position As Integer = start
        ' Integer halving gives the parent, e.g. position 5 has parent 2.
        Dim parent As Integer = CInt(Int(position / 2))
        Dim item As Integer = heap(position)
        Dim key As Double = keys(item)

        Do
            If position <= 1 OrElse key <= keys(heap(parent)) Then Exit Do
            heap(position) = heap(parent)
            heapPos(heap(position) + posOffset - 1) = position
            position = parent
            parent = CInt(Int(position / 2))
        Loop

        heap(position) = item
        heapPos(item + posOffset - 1) = position
    End Sub

    ''' <summary>
    ''' Moves the item at start toward the leaves of heap(1 .. size) while a child has a larger key,
    ''' always stepping to the larger child.
    ''' </summary>
    Public Sub SiftUp(ByRef start As Integer,
                      ByRef size As Integer,
                      ByRef keys As Double(),
                      ByRef heap As Integer(),
                      ByRef heapPos As Integer(),
                      posOffset As Integer)

        Dim position As Integer = start
        Dim child As Integer = 2 * position
        Dim item As Integer = heap(position)
        Dim key As Double = keys(item)

        Do
            If child > size Then Exit Do
            ' Children are compared after rounding to 12 decimals, so near-equal children pick the
            ' left one, while the item itself is compared unrounded.
            If child < size AndAlso Math.Round(keys(heap(child)), 12) < Math.Round(keys(heap(child + 1)), 12) Then
                child += 1
            End If
            If key >= keys(heap(child)) Then Exit Do
            heap(position) = heap(child)
            heapPos(heap(position) + posOffset - 1) = position
            position = child
            child = 2 * position
        Loop

        heap(position) = item
        heapPos(item + posOffset - 1) = position
    End Sub

End Class
