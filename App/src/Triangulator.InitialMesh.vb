' Builds per-polygon vertex lists, areas and length floors from a half-edge structure, picks split
' candidates, and splits regions and edges in place. The structure is links(row, edge): row 1 is
' the edge's start node, row 2 its region, row 3 the next edge around that region, row 4 its twin
' edge, where a non-positive twin means none. Solve carves the integer and real work arrays into
' blocks. It then runs BuildInitialMesh, SolveOffsets and NormalizeWeights in that order, stopping
' at the first nonzero ErrorCode. ComputeTolerance sets the shared ErrorCode, Center, Tolerance
' and Status, so it must run before any method that compares against Center - Tolerance.
Partial Friend Class Triangulator

    ''' <summary>
    ''' Work arrays are passed as base plus offset, so one intWork and one realWork hold several
    ''' logical arrays. Each stage reads the blocks the previous stage filled.
    ''' </summary>
    Public Sub Solve(ByRef flag As Boolean, ByRef param1 As Double, ByRef param2 As Double, ByRef param3 As Double,
                     ByRef param4 As Double, ByRef param5 As Double, ByRef mode As Integer, ByRef weightMode As Integer,
                     ByRef boundaryCount As Integer, ByRef pointCount As Integer, ByRef extraCount As Integer,
                     ByRef option1 As Integer, ByRef option2 As Integer, ByRef option3 As Integer,
                     ByRef maxNodes As Integer, ByRef maxTriangles As Integer,
                     ByRef coords As Double(,), ByRef labels As Integer(), ByRef indexList As Integer(), ByRef links As Integer(,),
                     ByRef measures As Double(), ByRef work1 As Double(), ByRef work2 As Double(), ByRef work3 As Double(),
                     ByRef intWork As Integer(), ByRef realWork As Double())
        Dim firstNode As Integer = 1
        ' In intWork, ivrt starts at index 1 and xivrt at pointStart; xivrt has pointCount + 1
        ' entries and so ends at nodeEnd.
        Dim pointStart As Integer = firstNode + extraCount
        Dim nodeEnd As Integer = pointStart + pointCount
        If nodeEnd > maxNodes Then
            ErrorCode = 6
            Return
        End If

        Dim firstTriangle As Integer = 1
        Dim triangleStart, triangleMid, triangleEnd As Integer
        If flag Then
            triangleStart = firstTriangle + pointCount
            triangleMid = triangleStart + extraCount
            ' realWork holds widsq (pointCount entries), edgval (extraCount) and vrtval
            ' (boundaryCount) back to back. For example, pointCount 3, extraCount 12 and
            ' boundaryCount 10 put them at 1..3, 4..15 and 16..25, so triangleEnd is 25 and wk
            ' starts at 26.
            triangleEnd = pointCount + extraCount + boundaryCount
            If triangleEnd > maxTriangles Then
                ErrorCode = 7
                Return
            End If
        Else
            ' Without flag, widsq, edgval and vrtval are never written, so no realWork is reserved
            ' for them and wk gets all of realWork from index 1.
            triangleStart = 1
            triangleMid = 1
            triangleEnd = 0
        End If

        Dim nodeOffset As Integer = firstNode
        Dim pointOffset As Integer = pointStart
        Dim triangleOffset As Integer = firstTriangle
        Dim startOffset As Integer = triangleStart
        Dim midOffset As Integer = triangleMid
        Dim freeOffset As Integer = triangleEnd + 1
        ' The space left after the reserved blocks becomes maxwk. In the example above,
        ' maxTriangles 40 leaves 15 entries, enough for polygons of up to 7 vertices.
        Dim freeTriangles As Integer = maxTriangles - triangleEnd
        BuildInitialMesh(flag, boundaryCount, pointCount, freeTriangles, coords, indexList, links, measures,
                         intWork, nodeOffset, intWork, pointOffset, realWork, triangleOffset, realWork, startOffset,
                         realWork, midOffset, work1, realWork, freeOffset)

        If ErrorCode = 0 Then
            ' SolveOffsets receives the same blocks plus the intWork space after xivrt, starting
            ' at nodeEnd + 1.
            Dim nodeWorkOffset As Integer = nodeEnd + 1
            Dim freeNodes As Integer = maxNodes - nodeEnd
            Dim remainingTriangles As Integer = maxTriangles - triangleEnd
            SolveOffsets(flag, param1, param2, param3, param4, param5, mode, weightMode, boundaryCount, pointCount,
                         extraCount, option1, option2, option3, freeNodes, remainingTriangles, coords, labels, indexList,
                         links, measures, intWork, nodeOffset, intWork, pointOffset, realWork, triangleOffset,
                         realWork, startOffset, realWork, midOffset, work1, work2, intWork, nodeWorkOffset,
                         realWork, freeOffset)
            If ErrorCode = 0 Then
                ' NormalizeWeights is given intWork at 1 and at pointCount + 1, so it needs 2 *
                ' pointCount entries; this reuses the space that held ivrt and xivrt.
                If 2 * pointCount > maxNodes Then
                    ErrorCode = 6
                    Return
                End If
                Dim pointsPlusOne As Integer = pointCount + 1
                NormalizeWeights(weightMode, pointCount, indexList, links, work1, work2, work3, intWork, intWork, pointsPlusOne)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the vertices of each polygon in cycle order from hvl: ivrt(xivrt(p) .. xivrt(p + 1) - 1)
    ''' for polygon p, so xivrt has npolg + 1 entries, and area(p) is the polygon's area. With hflag it
    ''' also sets the squared length floors read by SelectPeakIndex and ComputeCentroidMoments:
    ''' widsq(p), the squared width of polygon p over its vertices below Center - Tolerance; edgval(i),
    ''' the squared length of the edge from ivrt(i) to the next vertex; vrtval(v), the smallest edgval
    ''' of the edges at vertex v. Each array is addressed as a(k + offset - 1). wk holds one polygon's
    ''' x values and then its y values, so ErrorCode 7 means maxwk is below twice a polygon's size.
    ''' </summary>
    Public Sub BuildInitialMesh(ByRef hflag As Boolean, ByRef nvc As Integer, ByRef npolg As Integer, ByRef maxwk As Integer,
                                ByRef vcl As Double(,), ByRef hvl As Integer(), ByRef pvl As Integer(,), ByRef iang As Double(),
                                ByRef ivrt As Integer(), ByVal ivrtOff As Integer, ByRef xivrt As Integer(), ByVal xivrtOff As Integer,
                                ByRef widsq As Double(), ByVal widsqOff As Integer, ByRef edgval As Double(), ByVal edgvalOff As Integer,
                                ByRef vrtval As Double(), ByVal vrtvalOff As Integer, ByRef area As Double(), ByRef wk As Double(), ByVal wkOff As Integer)
        Dim vertexRow As Integer = 1
        Dim nextRow As Integer = 3
        Dim polygon, edge, position, first, count, kept, index, vertex, nextVertex, edgeStart, edgeEnd As Integer
        Dim lengthSq As Double
        ' A corner counts as reflex-free only when its iang is at least a tolerance below Center.
        Dim limit As Double = Center - Tolerance

        If hflag Then
            For vertex = 1 To nvc
                ' Starting at Double.MaxValue makes the first Min take the edge length; a vertex
                ' on no polygon edge keeps MaxValue.
                vrtval(vertex + vrtvalOff - 1) = Double.MaxValue
            Next
        End If

        position = 1
        For polygon = 1 To npolg
            ' The running position continues across polygons, so every polygon's vertices follow
            ' the previous one's in ivrt.
            xivrt(polygon + xivrtOff - 1) = position
            first = position
            edge = hvl(polygon)
            ' Follows row 3 from the head edge hvl(polygon) until it returns, recording each
            ' edge's start node; the cycle must close or the loop never ends.
            Do
                ivrt(position + ivrtOff - 1) = pvl(vertexRow, edge)
                position += 1
                edge = pvl(nextRow, edge)
            Loop While edge <> hvl(polygon)
            ' count is the polygon's vertex count, for example 4 for a quadrilateral stored at
            ' positions 7..10.
            count = position - first

            ' x values in wk(1 .. count) and y values in wk(count + 1 .. 2 * count), past wkOff - 1.
            If 2 * count > maxwk Then
                ErrorCode = 7
                Return
            End If
            For index = 1 To count
                vertex = ivrt(first + index - 1 + ivrtOff - 1)
                wk(index + wkOff - 1) = vcl(1, vertex)
                wk(count + index + wkOff - 1) = vcl(2, vertex)
            Next
            ' The y block starts count entries after the x block, which is why wk needs 2 * count
            ' entries.
            area(polygon) = 0.5 * TwiceSignedArea(count, wk, wkOff, wk, count + wkOff)

            If hflag Then
                ' Edge index pairs ivrt(index) with the following entry, wrapping the last vertex
                ' back to first, so edgval shares ivrt's positions.
                For index = first To position - 1
                    vertex = ivrt(index + ivrtOff - 1)
                    If index = position - 1 Then
                        nextVertex = ivrt(first + ivrtOff - 1)
                    Else
                        nextVertex = ivrt(index + 1 + ivrtOff - 1)
                    End If
                    lengthSq = (vcl(1, nextVertex) - vcl(1, vertex)) ^ 2 + (vcl(2, nextVertex) - vcl(2, vertex)) ^ 2
                    edgval(index + edgvalOff - 1) = lengthSq
                    ' Both endpoints take the length. A vertex shared by several polygons
                    ' therefore ends with the shortest edge touching it in any of them.
                    vrtval(vertex + vrtvalOff - 1) = Min(vrtval(vertex + vrtvalOff - 1), lengthSq)
                    vrtval(nextVertex + vrtvalOff - 1) = Min(vrtval(nextVertex + vrtvalOff - 1), lengthSq)
                Next

                ' Only the corners below Center - Tolerance go to SearchNearestEdge, as ClipPolygon
                ' and ComputeSubtreeSums pass only those to FindEndpoints.
                kept = 0
                ' The x and y values were only needed for the area, so wk is overwritten. Because
                ' kept never exceeds count, the kept x values never reach the y block at count +
                ' 1.
                edge = hvl(polygon)
                Do
                    If iang(edge) < limit Then
                        kept += 1
                        wk(kept + wkOff - 1) = vcl(1, pvl(vertexRow, edge))
                        wk(count + kept + wkOff - 1) = vcl(2, pvl(vertexRow, edge))
                    End If
                    edge = pvl(nextRow, edge)
                Loop While edge <> hvl(polygon)
                ' edgeStart and edgeEnd are filled by SearchNearestEdge but not read here; only
                ' widsq is kept.
                SearchNearestEdge(kept, wk, wkOff, wk, count + wkOff, edgeStart, edgeEnd, widsq(polygon + widsqOff - 1))
                If ErrorCode <> 0 Then Return
            End If
        Next
        ' The closing entry lets xivrt(p + 1) - xivrt(p) give every polygon's size, including the
        ' last, and xivrt(npolg + 1) - 1 gives the total vertex count.
        xivrt(npolg + 1 + xivrtOff - 1) = position
    End Sub

    Public Sub FindBestSplit(ByRef threshold As Double, ByRef originX As Double, ByRef originY As Double, ByRef pivot As Integer,
                             ByRef xs As Double(), ByVal xsOffset As Integer, ByRef ys As Double(), ByVal ysOffset As Integer,
                             ByRef codes As Integer(), ByVal codesOffset As Integer, ByRef values As Double(), ByVal valuesOffset As Integer,
                             ByRef lastIndex As Integer, ByRef order As Integer(), ByVal orderOffset As Integer,
                             ByRef coords As Double(,), ByRef links As Integer(,), ByRef measures As Double(),
                             ByRef bestScore As Double, ByRef firstIndex As Integer, ByRef secondIndex As Integer,
                             ByRef scores As Double(), ByVal scoresOffset As Integer)
        Dim bestCandidate As Integer = 0
        Dim score As Double = 0
        Dim upperIndex, aboveCount, scan, node As Integer
        Dim index As Integer = 0
        Dim inner, belowCount As Integer
        Dim lowerIndex As Integer = -1
        Dim outer As Integer
        Dim best As Double
        ' For example, with values(pivot) = 5.0 this lower bound is 5.0 - (Center - Tolerance),
        ' about 1.86.
        Dim limit As Double = values(pivot + valuesOffset - 1) - Center + Tolerance

        ' Walks order upward from position 0 to the first entry meeting the lower bound; the loop
        ' stops only when such an entry exists.
        Do While lowerIndex < 0
            If values(order(index + orderOffset) + valuesOffset - 1) >= limit Then
                lowerIndex = index
            Else
                index += 1
            End If
        Loop

        index = lastIndex
        upperIndex = -1
        limit = Center - Tolerance
        ' Walks down from lastIndex to the last entry at or below Center - Tolerance; again an
        ' entry must qualify for the loop to stop.
        Do While upperIndex < 0
            If values(order(index + orderOffset) + valuesOffset - 1) <= limit Then
                upperIndex = index
            Else
                index -= 1
            End If
        Loop

        bestScore = 0.0
        ' Each node between the two bounds is scored alone, and the highest positive score and its
        ' node are kept. If none scores above 0, bestCandidate stays 0.
        For index = lowerIndex To upperIndex
            node = order(index + orderOffset)
            score = ComputeIntegral(originX, originY, xs(node + xsOffset - 1), ys(node + ysOffset - 1), codes(node + codesOffset),
                                    values(node + valuesOffset - 1), values(pivot + valuesOffset - 1), coords, links, measures)
            If score > bestScore Then
                bestScore = score
                bestCandidate = order(index + orderOffset)
            End If
        Next

        best = bestScore
        ' A pair of nodes is only sought when the best single score misses threshold; Not (>=)
        ' also enters when either value is NaN.
        If Not (bestScore >= threshold) Then
            aboveCount = 0
            belowCount = 0
            ' scores is indexed by position in order, not by node. Entries below lowerIndex are
            ' zeroed, and scored only if their value exceeds bestScore.
            For outer = 0 To lowerIndex - 1
                scores(outer + scoresOffset - 1) = 0.0
                If values(order(outer + orderOffset) + valuesOffset - 1) > bestScore Then
                    node = order(outer + orderOffset)
                    score = ComputeIntegral(originX, originY, xs(node + xsOffset - 1), ys(node + ysOffset - 1), codes(node + codesOffset),
                                            values(node + valuesOffset - 1), values(pivot + valuesOffset - 1), coords, links, measures)
                    If score > bestScore Then
                        aboveCount += 1
                        scores(outer + scoresOffset - 1) = score
                    End If
                End If
            Next

            If aboveCount <> 0 Then
                limit = values(pivot + valuesOffset - 1) - bestScore
                ' Entries above upperIndex are tried only when some lower entry beat bestScore,
                ' and only if their value is below values(pivot) - bestScore.
                For inner = upperIndex + 1 To lastIndex
                    scores(inner + scoresOffset - 1) = 0.0
                    If values(order(inner + orderOffset) + valuesOffset - 1) < limit Then
                        node = order(inner + orderOffset)
                        score = ComputeIntegral(originX, originY, xs(node + xsOffset - 1), ys(node + ysOffset - 1), codes(node + codesOffset),
                                                values(node + valuesOffset - 1), values(pivot + valuesOffset - 1), coords, links, measures)
                        If score > bestScore Then
                            belowCount += 1
                            scores(inner + scoresOffset - 1) = score
                        End If
                    End If
                Next

                If belowCount <> 0 Then
                    scan = lastIndex
                    ' Pairs join a lower entry with a higher one. scan is not reset between
                    ' outers: if order lists values ascending, the gap for a fixed scan only grows
                    ' as outer steps down, so entries dropped once stay out of reach.
                    For outer = lowerIndex - 1 To 0 Step -1
                        If scan > upperIndex And scores(outer + scoresOffset - 1) > best Then
                            limit = values(order(outer + orderOffset) + valuesOffset - 1)
                            ' Drops top entries whose score cannot improve best or whose value is
                            ' more than Center - Tolerance above the outer entry's value.
                            Do While scan > upperIndex And (scores(scan + scoresOffset - 1) <= best Or values(order(scan + orderOffset) + valuesOffset - 1) - limit > Center - Tolerance)
                                scan -= 1
                            Loop
                            For inner = upperIndex + 1 To scan
                                If scores(inner + scoresOffset - 1) > best Then
                                    ' A pair scores the smallest of its value gap and its two
                                    ' single scores. For example, gap 1.2 with scores 0.9 and 1.5
                                    ' gives 0.9.
                                    score = MinOf3(values(order(inner + orderOffset) + valuesOffset - 1) - limit,
                                                          scores(outer + scoresOffset - 1), scores(inner + scoresOffset - 1))
                                    If score > best Then
                                        best = score
                                        firstIndex = order(outer + orderOffset)
                                        secondIndex = order(inner + orderOffset)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End If

        ' If no pair beat the single best, the single node is returned with secondIndex -1;
        ' otherwise bestScore becomes the pair score and firstIndex and secondIndex hold the
        ' pair's nodes.
        If best <= bestScore Then
            firstIndex = bestCandidate
            secondIndex = -1
            Return
        End If
        bestScore = best
    End Sub

    ''' <summary>
    ''' Finds two columns of links whose rows 1..3 contain value, the first scanning down from
    ''' startColumn. For example, with value in columns 2, 5 and 8 and startColumn 10, the first
    ''' match is column 8; findSecond then gives 5, otherwise the second search gives 2. ErrorCode
    ''' 231 means a search ran out of columns.
    ''' </summary>
    Public Sub MatchPattern(ByRef value As Integer, ByRef startColumn As Integer, ByRef findSecond As Boolean,
                            ByRef links As Integer(,), ByVal columnCount As Integer, ByRef columns As Integer(), ByRef rows As Integer())
        Dim row, column As Integer
        Dim slot As Integer = 1
        row = 1
        column = startColumn
        Do
            If links(row, column) <> value Then
                row += 1
                ' Rows are tried 1 to 3 before moving to the next lower column.
                If row <= 3 Then Continue Do
                row = 1
                column -= 1
                If column > 0 Then Continue Do
                ErrorCode = 231
                Return
            End If
            columns(slot) = column
            rows(slot) = row
            If slot = 2 Then Return
            slot = 2
            If findSecond Then
                ' With findSecond the search resumes one column lower, at row 1, so a second match
                ' in the same column is never taken.
                row = 1
                column -= 1
                If column > 0 Then Continue Do
                ErrorCode = 231
                Return
            End If
            Exit Do
        Loop

        ' Without findSecond, columns are scanned upward from 1 and must stay below the first
        ' match's column.
        row = 1
        column = 1
        Do
            If column >= columns(1) Then
                ErrorCode = 231
                Return
            End If
            Do
                If links(row, column) = value Then
                    columns(2) = column
                    rows(2) = row
                    Return
                End If
                row += 1
            Loop While row <= 3
            row = 1
            column += 1
        Loop
    End Sub

    ''' <summary>
    ''' For each edge loop, stores in extremes(i) the edge whose start node is highest and in
    ''' extremes(i + loopCount) the edge whose start node is lowest. Both halves are then sorted.
    ''' </summary>
    Public Sub BuildHull(ByRef loopCount As Integer, ByRef coords As Double(,), ByRef loopStarts As Integer(),
                         ByVal startsOffset As Integer, ByRef links As Integer(,), ByRef extremes As Integer())
        Dim node As Integer = 0, highest As Integer = 0, lowest As Integer = 0
        Dim highY As Double = 0, lowX As Double = 0, x As Double = 0, highX As Double = 0, y As Double = 0, lowY As Double = 0
        Dim nodeRow As Integer = 1
        Dim nextRow As Integer = 3
        Dim edge, current, loopIndex, slot, secondStart As Integer

        For loopIndex = 1 To loopCount
            current = loopStarts(loopIndex + startsOffset - 1)
            edge = current
            Do
                node = links(nodeRow, edge)
                ' The loop's first edge seeds both extremes, so a single-edge loop yields the same
                ' edge twice.
                If edge = current Then
                    lowest = edge
                    highest = edge
                    lowX = coords(1, node)
                    lowY = coords(2, node)
                    highX = lowX
                    highY = lowY
                Else
                    x = coords(1, node)
                    y = coords(2, node)
                    ' Ties in y are broken by x: a lower node with equal y must have the smaller
                    ' x, a higher one the larger x.
                    If y < lowY Or (y = lowY And x < lowX) Then
                        lowest = edge
                        lowX = x
                        lowY = y
                    ElseIf y > highY Or (y = highY And x > highX) Then
                        highest = edge
                        highX = x
                        highY = y
                    End If
                End If
                edge = links(nextRow, edge)
            Loop While edge <> current
            extremes(loopIndex) = highest
            extremes(loopIndex + loopCount) = lowest
        Next

        ' Insertion sort of the first half, highest node first, with equal y ordered by larger x.
        For loopIndex = 2 To loopCount
            current = extremes(loopIndex)
            node = links(nodeRow, current)
            x = coords(1, node)
            y = coords(2, node)
            slot = loopIndex
            Do
                edge = extremes(slot - 1)
                node = links(nodeRow, edge)
                If Not (y > coords(2, node) Or (y = coords(2, node) And x > coords(1, node))) Then Exit Do
                extremes(slot) = edge
                slot -= 1
            Loop While slot > 1
            extremes(slot) = current
        Next

        secondStart = loopCount + 1
        ' Insertion sort of the second half, lowest node first; slot never drops below loopCount +
        ' 1, so the halves never mix.
        For loopIndex = secondStart + 1 To loopCount + loopCount
            current = extremes(loopIndex)
            node = links(nodeRow, current)
            x = coords(1, node)
            y = coords(2, node)
            slot = loopIndex
            Do
                edge = extremes(slot - 1)
                node = links(nodeRow, edge)
                If Not (y < coords(2, node) Or (y = coords(2, node) And x < coords(1, node))) Then Exit Do
                extremes(slot) = edge
                slot -= 1
            Loop While slot > secondStart
            extremes(slot) = current
        Next
    End Sub

    Public Sub ComputeTolerance(ByRef tol As Double)
        ErrorCode = 0
        ' Center approximates pi, and the methods here compare corner values against Center -
        ' Tolerance.
        Center = 3.1415927
        Dim epsilon As Double = 1.0
        ' Halving stops at the first epsilon that no longer changes 1.0; for Double that is 2^-53,
        ' about 1.1e-16, making the floor about 1.1e-14.
        Do
            epsilon /= 2.0
        Loop While 1.0 + epsilon > 1.0
        ' tol is raised to the floor, and Tolerance takes the floored value.
        If tol < 100.0 * epsilon Then
            tol = 100.0 * epsilon
        End If
        Tolerance = tol
        ' ErrorCode and Status are both cleared here, so this call starts a fresh run.
        Status = 0
    End Sub

    ''' <summary>
    ''' Adds a diagonal from the start node of edgeA to the start node of edgeB, splitting their
    ''' region in two. edgeA and edgeB become the diagonal's two sides, and two new edges take over
    ''' their old boundary roles.
    ''' </summary>
    Public Sub UpdateLinks(ByRef edgeA As Integer, ByRef edgeB As Integer, ByRef regionCount As Integer, ByRef edgeCount As Integer,
                           ByRef maxRegions As Integer, ByRef maxEdges As Integer, ByRef coords As Double(,),
                           ByRef regionLabels As Integer(), ByRef regionEdges As Integer(), ByRef links As Integer(,),
                           ByRef areas As Double())
        Dim newEdgeA As Integer = 0, nodeA As Integer = 0, nodeB As Integer = 0, newEdgeB As Integer = 0
        Dim nodeRow As Integer = 1
        Dim regionRow As Integer = 2
        Dim nextRow As Integer = 3
        Dim twinRow As Integer = 4
        Dim edge, nodeC As Integer

        ' ErrorCode 4 means no region slot is free and 5 means fewer than two edge slots remain;
        ' nothing is changed in either case.
        If regionCount >= maxRegions Then
            ErrorCode = 4
            Return
        End If
        If edgeCount + 2 > maxEdges Then
            ErrorCode = 5
            Return
        End If
        edgeCount = edgeCount + 2

        newEdgeA = edgeCount - 1
        newEdgeB = edgeCount
        nodeA = links(nodeRow, edgeA)
        nodeB = links(nodeRow, edgeB)
        links(nodeRow, newEdgeA) = nodeA
        links(nodeRow, newEdgeB) = nodeB
        ' newEdgeA's region is left for the loop below to set.
        links(regionRow, newEdgeB) = links(regionRow, edgeA)
        links(nextRow, newEdgeA) = links(nextRow, edgeA)
        links(nextRow, newEdgeB) = links(nextRow, edgeB)
        ' After rewiring, edgeA runs from nodeA to nodeB and continues into newEdgeB, while edgeB
        ' runs back from nodeB and continues into newEdgeA.
        links(nextRow, edgeA) = newEdgeB
        links(nextRow, edgeB) = newEdgeA
        ' The new edges inherit the old twins, and the old twins are pointed back at them, so twin
        ' links stay mutual; edgeA and edgeB become each other's twins.
        links(twinRow, newEdgeA) = links(twinRow, edgeA)
        links(twinRow, newEdgeB) = links(twinRow, edgeB)
        links(twinRow, edgeA) = edgeB
        links(twinRow, edgeB) = edgeA
        If links(twinRow, newEdgeA) > 0 Then
            links(twinRow, links(twinRow, newEdgeA)) = newEdgeA
        End If
        If links(twinRow, newEdgeB) > 0 Then
            links(twinRow, links(twinRow, newEdgeB)) = newEdgeB
        End If

        ' The value at nodeA is split: newEdgeA takes the part between the diagonal and its own
        ' direction, and edgeA keeps the rest, so the two parts still sum to the old value. The
        ' same is done at nodeB.
        nodeC = links(nodeRow, links(nextRow, newEdgeA))
        areas(newEdgeA) = VertexAngle(coords(1, nodeB), coords(2, nodeB), coords(1, nodeA), coords(2, nodeA), coords(1, nodeC), coords(2, nodeC))
        areas(edgeA) = areas(edgeA) - areas(newEdgeA)
        nodeC = links(nodeRow, links(nextRow, newEdgeB))
        areas(newEdgeB) = VertexAngle(coords(1, nodeA), coords(2, nodeA), coords(1, nodeB), coords(2, nodeB), coords(1, nodeC), coords(2, nodeC))
        areas(edgeB) = areas(edgeB) - areas(newEdgeB)
        regionCount = regionCount + 1

        ' The cycle through newEdgeA forms the new region, numbered regionCount. The cycle through
        ' edgeA keeps the old number, and the new region copies its label.
        edge = newEdgeA
        Do
            links(regionRow, edge) = regionCount
            edge = links(nextRow, edge)
        Loop While edge <> newEdgeA
        regionEdges(links(regionRow, edgeA)) = edgeA
        regionEdges(regionCount) = newEdgeA
        regionLabels(regionCount) = regionLabels(links(regionRow, edgeA))
    End Sub

    ''' <summary>
    ''' Inserts node (x, y) on edge, so edge ends at the new node and newEdge continues from it to
    ''' the old next edge. If edge has a twin, the twin is split the same way.
    ''' </summary>
    Public Sub RelaxEdges(ByRef x As Double, ByRef y As Double, ByRef edge As Integer, ByRef nodeCount As Integer,
                          ByRef edgeCount As Integer, ByRef maxNodes As Integer, ByRef maxEdges As Integer,
                          ByRef coords As Double(,), ByRef links As Integer(,), ByRef angles As Double(), ByRef newEdge As Integer)
        Dim nextEdge As Integer = 0, nextOfEdge As Integer = 0, splitEdge As Integer = 0, twin As Integer = 0
        Dim nodeRow As Integer = 1
        Dim regionRow As Integer = 2
        Dim nextRow As Integer = 3
        Dim twinRow As Integer = 4

        ' ErrorCode 3 means the node array is full and 5 that two edge slots are not free; two are
        ' required even when edge has no twin.
        If nodeCount >= maxNodes Then
            ErrorCode = 3
            Return
        End If
        If edgeCount + 2 > maxEdges Then
            ErrorCode = 5
            Return
        End If
        nodeCount = nodeCount + 1

        coords(1, nodeCount) = x
        coords(2, nodeCount) = y
        nextOfEdge = links(nextRow, edge)
        edgeCount = edgeCount + 1
        newEdge = edgeCount
        links(nodeRow, newEdge) = nodeCount
        links(regionRow, newEdge) = links(regionRow, edge)
        links(nextRow, edge) = newEdge
        links(nextRow, newEdge) = nextOfEdge
        ' The new corner gets Center, the value for a straight corner; the code does not check
        ' that (x, y) lies on the edge.
        angles(newEdge) = Center
        links(twinRow, newEdge) = links(twinRow, edge)
        ' A boundary edge has no twin, so only one edge is added and newEdge keeps the
        ' non-positive twin value.
        If 0 >= links(twinRow, edge) Then Return

        twin = links(twinRow, edge)
        nextEdge = links(nextRow, twin)
        edgeCount = edgeCount + 1
        splitEdge = edgeCount
        links(nodeRow, splitEdge) = nodeCount
        links(regionRow, splitEdge) = links(regionRow, twin)
        links(nextRow, twin) = splitEdge
        links(nextRow, splitEdge) = nextEdge
        angles(splitEdge) = Center
        ' If edge runs from P to Q, the twin pairs become edge (P to new node) with splitEdge (new
        ' node to P), and newEdge (new node to Q) with twin (Q to new node).
        links(twinRow, edge) = splitEdge
        links(twinRow, splitEdge) = edge
        links(twinRow, twin) = newEdge
    End Sub

End Class
