' Fills a rotated boundary with rows of evenly spaced nodes and stitches them, and the band
' between them and an outer hull, into triangles appended to a shared segments table.
' BuildSegments lays out scratch blocks in realWork and intWork and traces a boundary. When a
' boundary exists, it rotates it and has InterpolateSegments place nodes row by row and record
' their closed outline order, then rotates the hull to start near that outline and lets
' BuildLinkTable zip the hull and the outline together. With no boundary, it splits the hull
' itself into two chains between two endpoints and zips those. BuildLinkTable emits each triangle
' through RecordLink, which also fills neighbour links, while RotateRange and ComputeCost serve as
' helpers. Failures set ErrorCode and return early, and BuildSegments tests it before going on.
Partial Friend Class Triangulator

    ''' <summary>
    ''' Appends chainCount new triangles to segments (rows 1 to 3, in the columns after
    ''' segmentCount) and then advances segmentCount; hull, nodes, intWork and realWork are changed
    ''' in place. ErrorCode 6 or 7 means a scratch array is too short, 9 means too many segments,
    ''' and 3 or 10 can come from InterpolateSegments.
    ''' </summary>
    Public Sub BuildSegments(ByRef pointCount As Integer, ByRef xs() As Double, ByVal xOffset As Integer, ByRef ys() As Double, ByVal yOffset As Integer, ByRef spacing As Double, ByRef hullCount As Integer, ByRef hull() As Integer, ByVal hullOffset As Integer, ByRef linkCount As Integer, ByRef nodeCount As Integer, ByRef segmentCount As Integer, ByRef maxNodes As Integer, ByRef maxSegments As Integer, ByRef intWorkSize As Integer, ByRef realWorkSize As Integer, ByRef nodes(,) As Double, ByRef segments(,) As Integer, ByRef intWork() As Integer, ByVal intWorkOffset As Integer, ByRef realWork() As Double, ByVal realWorkOffset As Integer, ByRef links(,) As Integer)
        Dim xStart As Integer = 0, yStart As Integer = 0, orderStart As Integer = 0, boundaryCount As Integer = 0
        Dim endIndex As Integer = 0, startIndex As Integer = 0, lowIndex As Integer = 0, firstVertex As Integer = 0
        Dim orderFirst As Integer = 0, lastVertex As Integer = 0, lastSlot As Integer = 0, orderCount As Integer = 0
        Dim cosA As Double = 0, distance As Double = 0, sinA As Double = 0, threshold As Double = 0
        Dim leftLinks(,) As Integer = Nothing, rightLinks(,) As Integer = Nothing
        ' intWork must hold at least one slot per point plus one; ErrorCode 6 marks an integer
        ' workspace that is too small.
        If intWorkSize < pointCount + 1 Then
            ErrorCode = 6
            Return
        End If
        ' realWork holds three blocks: x and y copies of pointCount+1 entries each, then
        ' pointCount spacing values, 3*pointCount+2 slots in all.
        If realWorkSize < 3 * pointCount + 2 Then
            ErrorCode = 7
            Return
        End If
        Dim spacingStart, xNext, yNext, chainStart, linkWork, linkWorkEnd, index, chainCount As Integer
        Dim xBase As Integer = 1
        Dim spacingBase, linkStart As Integer
        ' The block bases are 1-based: with pointCount 4, x starts at 1, y at 6 and the spacing
        ' block at 11, which ends at slot 14.
        Dim yBase As Integer = xBase + pointCount + 1
        spacingBase = yBase + pointCount + 1
        Dim orderBase As Integer = 1
        Dim nodeY, nodeX, bestDistance As Double
        ' Every point gets the same spacing value, spacing divided by the square root of two, so a
        ' spacing of 1 gives about 0.7071.
        Dim diagonal As Double = spacing / Math.Sqrt(2.0)
        Dim refX, refY As Double
        Dim visible As Boolean
        Dim block(,) As Integer
        Dim row, col, rightCount As Integer

        For index = 0 To pointCount - 1
            realWork(spacingBase + index + realWorkOffset - 1) = diagonal
        Next
        ' These convert the 1-based block bases into absolute array positions shifted by the
        ' caller's offsets.
        spacingStart = spacingBase + realWorkOffset - 1
        xStart = xBase + realWorkOffset - 1
        yStart = yBase + realWorkOffset - 1
        orderStart = orderBase + intWorkOffset - 1
        ' TraceBoundary reads the points and the spacing block and writes boundary coordinates
        ' into the x and y blocks and an index order into intWork; a boundaryCount of zero selects
        ' the hull-only path below.
        TraceBoundary(pointCount, xs, xOffset, ys, yOffset, realWork, spacingStart, boundaryCount, realWork, xStart, realWork, yStart, intWork, orderStart)
        If ErrorCode <> 0 Then Return

        If boundaryCount > 0 Then
            visible = True
        Else
            visible = False
        End If

        If visible Then
            xNext = xBase + 1 + realWorkOffset - 1
            yNext = yBase + 1 + realWorkOffset - 1
            ' FindEndpoints is given the blocks one slot in and returns the two vertices that
            ' RotateAndShift then uses to set the rotation and the lowest entry lowIndex.
            FindEndpoints(boundaryCount, realWork, xNext, realWork, yNext, firstVertex, lastVertex, distance)
            If ErrorCode <> 0 Then Return
            xStart = xBase + realWorkOffset - 1
            yStart = yBase + realWorkOffset - 1
            RotateAndShift(boundaryCount, realWork, xStart, realWork, yStart, firstVertex, lastVertex, lowIndex, cosA, sinA)
            ' Sizes the order array at six slots per row from the rotated height: a drop of 2.5
            ' spacings gives floor 2, three rows and lastSlot 18, and order needs slots 0 to
            ' lastSlot.
            lastSlot = CInt(6.0 * (1.0 + Int((realWork(yBase + realWorkOffset - 1) - realWork(yBase + lowIndex + realWorkOffset - 1)) / spacing)))
            If lastSlot + 1 > intWorkSize Then
                ErrorCode = 6
                Return
            End If
            orderFirst = 1
            chainStart = orderFirst + intWorkOffset - 1
            ' InterpolateSegments writes order into intWork from its first slot; entries 0 to
            ' orderCount form a closed outline whose first and last entries are the same node.
            InterpolateSegments(boundaryCount, realWork, xStart, realWork, yStart, spacing, lowIndex, cosA, sinA, linkCount, nodeCount, segmentCount, maxNodes, maxSegments, lastSlot, nodes, segments, orderCount, intWork, chainStart)
            If ErrorCode <> 0 Then Return
            ' The reference point is order entry 0, the first node of the top row.
            refX = nodes(1, intWork(orderFirst + intWorkOffset - 1))
            refY = nodes(2, intWork(orderFirst + intWorkOffset - 1))
            ' sinA*x + cosA*y undoes the rotation applied in InterpolateSegments and yields a
            ' node's row coordinate, so threshold is the top row's rowY and hull nodes at or below
            ' it are skipped when choosing the start.
            If orderCount > 0 Then threshold = sinA * refX + cosA * refY
            ' bestDistance starts far beyond any spacing-scale distance; if no hull node
            ' qualifies, startIndex keeps its initial 0.
            bestDistance = 100000.0 * spacing ^ 2
            For index = 0 To hullCount - 1
                nodeX = nodes(1, hull(index + hullOffset))
                nodeY = nodes(2, hull(index + hullOffset))
                If orderCount <= 0 OrElse Not (sinA * nodeX + cosA * nodeY <= threshold) Then
                    distance = (nodeX - refX) ^ 2 + (nodeY - refY) ^ 2
                    If distance < bestDistance Then
                        bestDistance = distance
                        startIndex = index
                    End If
                End If
            Next
            ' Rotating makes the chosen hull node entry 0, and copying it to slot hullCount closes
            ' the hull so the merge can step from the last vertex back to the first.
            RotateRange(hullCount, hull, hullOffset, startIndex)
            hull(hullCount + hullOffset) = hull(0 + hullOffset)
            ' Two closed chains of hullCount and orderCount edges bound a ring that needs one
            ' triangle per edge, hullCount + orderCount in all.
            chainCount = hullCount + orderCount
            ' Link scratch space in intWork begins right after order entries 0 to orderCount.
            linkStart = orderFirst + orderCount + 1
        Else
            ' Without a boundary, the hull is split into two chains between the endpoints that
            ' FindEndpoints picks from the raw points.
            FindEndpoints(pointCount, xs, 1 + xOffset, ys, 1 + yOffset, firstVertex, lastVertex, distance)
            If ErrorCode <> 0 Then Return
            startIndex = 0
            ' Coordinates are matched by exact equality; if no hull node matches, startIndex
            ' reaches hullCount, which RotateRange reduces to no shift.
            Do While startIndex < hullCount
                If xs(firstVertex + xOffset) = nodes(1, hull(startIndex + hullOffset)) And ys(firstVertex + yOffset) = nodes(2, hull(startIndex + hullOffset)) Then Exit Do
                startIndex += 1
            Loop
            RotateRange(hullCount, hull, hullOffset, startIndex)
            hull(hullCount + hullOffset) = hull(0 + hullOffset)
            endIndex = 1
            ' endIndex is where the second endpoint sits after rotation, so hull entries 0 to
            ' endIndex form one chain from the first endpoint to the second.
            Do While endIndex < hullCount
                If xs(lastVertex + xOffset) = nodes(1, hull(endIndex + hullOffset)) And ys(lastVertex + yOffset) = nodes(2, hull(endIndex + hullOffset)) Then Exit Do
                endIndex += 1
            Loop
            ' Reverses hull entries endIndex+1 to hullCount-1 by swapping pairs from both ends;
            ' when CInt rounds the half-length up, the extra pass only swaps the middle entry with
            ' itself.
            startIndex = hullCount
            For index = endIndex + 1 To CInt(endIndex + (hullCount - endIndex - 1) / 2)
                startIndex -= 1
                firstVertex = hull(index + hullOffset)
                hull(index + hullOffset) = hull(startIndex + hullOffset)
                hull(startIndex + hullOffset) = firstVertex
            Next
            ' Slot hullCount repeats the second endpoint, so the second chain, read from entry
            ' endIndex, also ends there; its entry 1 is the first endpoint's other neighbour.
            hull(hullCount + hullOffset) = hull(endIndex + hullOffset)
            ' A polygon of hullCount vertices splits into hullCount - 2 triangles, and this path
            ' needs no scratch offset.
            chainCount = hullCount - 2
            linkStart = 1
        End If

        ' Capacity is checked once for all new triangles before any are written, since the copies
        ' below fill columns segmentCount+1 to segmentCount+chainCount.
        If segmentCount + chainCount > maxSegments Then
            ErrorCode = 9
            Return
        End If
        ' LinkNodes uses 3*chainCount slots from linkWork plus more from linkWorkEnd, up to
        ' slot linkStart+4*chainCount-1.
        If intWorkSize < linkStart + 4 * chainCount - 1 Then
            ErrorCode = 6
            Return
        End If

        If visible Then
            chainStart = orderFirst + intWorkOffset - 1
            linkWork = linkStart + intWorkOffset - 1
            ' The closed hull is the left chain and the closed outline the right; the resulting
            ' triangles are copied into segments after the existing columns.
            BuildLinkTable(visible, hullCount, orderCount, hull, hullOffset, intWork, chainStart, linkCount, nodes, leftLinks, links)
            For row = 1 To leftLinks.GetLength(0) - 1
                For col = 1 To leftLinks.GetLength(1) - 1
                    segments(row, col + segmentCount) = leftLinks(row, col)
                Next
            Next
        Else
            linkWork = linkStart + intWorkOffset - 1
            rightCount = hullCount - endIndex
            ' Merges the first endIndex steps of hull with the chain starting at hull entry
            ' endIndex; rightLinks is sized for hullCount triangles, but only the first chainCount
            ' are copied.
            BuildLinkTable(visible, endIndex, rightCount, hull, hullOffset, hull, endIndex + hullOffset, linkCount, nodes, rightLinks, links)
            For row = 1 To rightLinks.GetLength(0) - 1
                For col = 1 To chainCount
                    segments(row, col + segmentCount) = rightLinks(row, col)
                Next
            Next
        End If

        If ErrorCode = 0 Then
            ' LinkNodes' second scratch area begins 3*chainCount slots after linkWork.
            linkWorkEnd = linkStart + 3 * chainCount + intWorkOffset - 1
            ' The new triangles are copied into a block indexed from column 1 so LinkNodes works
            ' on them apart from earlier segments, and they are copied back after it changes them.
            ReDim block(3, chainCount)
            For row = 1 To block.GetLength(0) - 1
                For col = 1 To block.GetLength(1) - 1
                    block(row, col) = segments(row, col + segmentCount)
                Next
            Next
            LinkNodes(visible, linkCount, chainCount, nodes, block, links, linkWork, intWork, linkWorkEnd)
            For row = 1 To block.GetLength(0) - 1
                For col = 1 To block.GetLength(1) - 1
                    segments(row, col + segmentCount) = block(row, col)
                Next
            Next
            ' segmentCount is advanced only on success, after the triangles are final.
            segmentCount = segmentCount + chainCount
        End If
    End Sub

    ''' <summary>
    ''' Zips two vertex chains into a strip: each step adds one triangle using the next vertex of
    ''' one chain and the current vertex of the other, advancing the side the tests pick, until both
    ''' chains are used up. In visible mode both chains are closed rings walked from entry 0;
    ''' otherwise both start at left entry 0, covered by a fixed first triangle.
    ''' </summary>
    Public Sub BuildLinkTable(ByRef visible As Boolean, ByRef leftCount As Integer, ByRef rightCount As Integer, ByRef leftChain() As Integer, ByVal leftOffset As Integer, ByRef rightChain() As Integer, ByVal rightOffset As Integer, ByRef linkCount As Integer, ByRef nodes(,) As Double, ByRef triangles(,) As Integer, ByRef neighbours(,) As Integer)
        Dim rightEnd As Integer = 0, nextCost As Integer = 0, rightPos As Integer = 0, leftPos As Integer = 0, leftCost As Integer = 0, leftEnd As Integer = 0
        Dim rightY0 As Double = 0, leftY0 As Double = 0, rightX0 As Double = 0, leftX1 As Double = 0, rightX1 As Double = 0, leftY1 As Double = 0, rightY1 As Double = 0
        ' triangles has leftCount + rightCount columns; outerIndex, one past them, marks a
        ' neighbour slot outside the strip.
        ReDim triangles(3, leftCount + rightCount)
        Dim outerIndex As Integer = leftCount + rightCount + 1
        Dim triangleCount As Integer = 0
        Dim leftX0 As Double
        Dim advanceLeft As Boolean
        Dim offsetZero As Double
        Dim sign As Integer

        If visible Then
            leftEnd = leftCount
            rightEnd = rightCount
            leftPos = 0
            rightPos = 0
        Else
            advanceLeft = True
            ' The first triangle joins left entry 0 with its neighbours on both chains; its
            ' predecessor slot gets outerIndex because no earlier triangle exists.
            RecordLink(advanceLeft, leftChain(1 + leftOffset), rightChain(1 + rightOffset), leftChain(0 + leftOffset), outerIndex, triangleCount, triangles, neighbours)
            neighbours(2, 1) = outerIndex
            ' With three or fewer vertices in total, that single triangle is the whole strip.
            If leftCount + rightCount <= 3 Then Return
            ' The last entry of each chain is the shared second endpoint, so the walk stops one
            ' short and a tail loop below steps onto it.
            leftEnd = leftCount - 1
            rightEnd = rightCount - 1
            leftPos = 1
            rightPos = 1
            ' Setting both costs to 1 keeps the cost clause false, so only DiagonalTest picks the
            ' side on this path.
            leftCost = 1
            nextCost = 1
        End If

        ' Each pass consumes one vertex from one chain, so the loop ends as soon as either cursor
        ' reaches its end.
        Do Until leftPos >= leftEnd Or rightPos >= rightEnd
            leftX0 = nodes(1, leftChain(leftPos + leftOffset))
            leftY0 = nodes(2, leftChain(leftPos + leftOffset))
            leftX1 = nodes(1, leftChain(leftPos + 1 + leftOffset))
            leftY1 = nodes(2, leftChain(leftPos + 1 + leftOffset))
            rightX0 = nodes(1, rightChain(rightPos + rightOffset))
            rightY0 = nodes(2, rightChain(rightPos + rightOffset))
            rightX1 = nodes(1, rightChain(rightPos + 1 + rightOffset))
            rightY1 = nodes(2, rightChain(rightPos + 1 + rightOffset))
            ' DiagonalTest receives the current right edge and left edge; a result of zero or less
            ' advances the left chain.
            sign = DiagonalTest(rightX1, rightY1, rightX0, rightY0, leftX0, leftY0, leftX1, leftY1)
            If visible Then
                offsetZero = 0.0
                ' The left chain's current and next vertices are classified against the right
                ' edge; when both lie on it or counter-clockwise of it, the left chain advances
                ' even if DiagonalTest favours the right.
                leftCost = ComputeCost(leftX0, leftY0, rightX0, rightY0, rightX1, rightY1, offsetZero)
                offsetZero = 0.0
                nextCost = ComputeCost(leftX1, leftY1, rightX0, rightY0, rightX1, rightY1, offsetZero)
            End If
            If sign <= 0 Or (leftCost <= 0 And nextCost <= 0) Then
                advanceLeft = True
                ' Advancing left makes the triangle (next left, current right, current left).
                RecordLink(advanceLeft, leftChain(leftPos + 1 + leftOffset), rightChain(rightPos + rightOffset), leftChain(leftPos + leftOffset), outerIndex, triangleCount, triangles, neighbours)
                leftPos += 1
            Else
                advanceLeft = False
                ' Advancing right makes the triangle (current left, next right, current right).
                RecordLink(advanceLeft, leftChain(leftPos + leftOffset), rightChain(rightPos + 1 + rightOffset), rightChain(rightPos + rightOffset), outerIndex, triangleCount, triangles, neighbours)
                rightPos += 1
            End If
        Loop

        ' Whichever chain still has vertices is finished alone; these Do loops run their body at
        ' least once.
        If leftPos < leftEnd Then
            ' On the hull-only path, if the right chain stopped at its shortened end, the left
            ' chain runs to its last entry so the final triangle closes on the shared endpoint.
            If Not visible And rightPos = rightEnd Then leftEnd += 1
            Do
                advanceLeft = True
                RecordLink(advanceLeft, leftChain(leftPos + 1 + leftOffset), rightChain(rightPos + rightOffset), leftChain(leftPos + leftOffset), outerIndex, triangleCount, triangles, neighbours)
                leftPos += 1
            Loop While leftPos < leftEnd
        Else
            ' Likewise, when the left chain stopped exactly at its end, the right chain runs on to
            ' its last entry.
            If Not visible And leftPos = leftEnd Then rightEnd += 1
            Do
                advanceLeft = False
                RecordLink(advanceLeft, leftChain(leftPos + leftOffset), rightChain(rightPos + 1 + rightOffset), rightChain(rightPos + rightOffset), outerIndex, triangleCount, triangles, neighbours)
                If visible Then
                    offsetZero = 0.0
                    leftCost = ComputeCost(nodes(1, leftChain(leftPos + leftOffset)), nodes(2, leftChain(leftPos + leftOffset)), nodes(1, rightChain(rightPos + 1 + rightOffset)), nodes(2, rightChain(rightPos + 1 + rightOffset)), nodes(1, rightChain(rightPos + rightOffset)), nodes(2, rightChain(rightPos + rightOffset)), offsetZero)
                End If
                rightPos += 1
            Loop While rightPos < rightEnd
        End If

        ' In visible mode the first triangle got predecessor 0; that slot is pointed at the last
        ' triangle, leftCount + rightCount, so the strip closes into a ring.
        If visible Then
            If neighbours(2, 1) = 0 Then
                neighbours(2, 1) = leftCount + rightCount
            Else
                neighbours(3, 1) = leftCount + rightCount
            End If
        End If
    End Sub

    ''' <summary>
    ''' Classifies a point against the directed line from start to end, shifted by offset times the
    ''' edge length: 1 when it lies clockwise of the line, -1 when counter-clockwise, and 0 within
    ''' the tolerance band.
    ''' </summary>
    Public Function ComputeCost(ByRef pointX As Double, ByRef pointY As Double, ByRef startX As Double, ByRef startY As Double, ByRef endX As Double, ByRef endY As Double, ByRef offset As Double) As Integer
        Dim result As Integer = 0
        Dim cross As Double = 0, edgeY As Double = 0, toPointX As Double = 0, toPointY As Double = 0, limit As Double = 0
        Dim edgeX As Double = endX - startX
        edgeY = endY - startY
        toPointX = pointX - startX
        toPointY = pointY - startY
        ' The band scales with the largest coordinate difference, so the test is relative: with
        ' differences up to 10, the band is 10 times Tolerance.
        limit = Tolerance * MaxOf5(Math.Abs(edgeX), Math.Abs(edgeY), Math.Abs(toPointX), Math.Abs(toPointY), Math.Abs(offset))
        ' Worked: start (0,0), end (1,0) and point (0,-1) give edge (1,0), toPoint (0,-1) and
        ' cross = 0*0 - 1*(-1) = 1, so a point below a rightward edge returns 1 whenever 1 exceeds
        ' Tolerance.
        cross = edgeY * toPointX - edgeX * toPointY + offset * Math.Sqrt(edgeX * edgeX + edgeY * edgeY)
        If limit < cross Then
            result = 1
        ElseIf -limit <= cross Then
            result = 0
        Else
            result = -1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Appends the triangle (vertexA, vertexB, vertexC) and its neighbour row: slot 1 holds the
    ''' triangle's own number, and the previous triangle and outerIndex go to slots 2 and 3 in an
    ''' order set by the side that advanced. For the first triangle the previous index is 0, which
    ''' BuildLinkTable replaces afterwards.
    ''' </summary>
    Public Sub RecordLink(ByRef advanceLeft As Boolean, ByRef vertexA As Integer, ByRef vertexB As Integer, ByRef vertexC As Integer, ByRef outerIndex As Integer, ByRef triangleCount As Integer, ByRef triangles(,) As Integer, ByRef neighbours(,) As Integer)
        triangleCount = triangleCount + 1
        triangles(1, triangleCount) = vertexA
        triangles(2, triangleCount) = vertexB
        triangles(3, triangleCount) = vertexC
        neighbours(1, triangleCount) = triangleCount
        If advanceLeft Then
            neighbours(2, triangleCount) = triangleCount - 1
            neighbours(3, triangleCount) = outerIndex
        Else
            neighbours(2, triangleCount) = outerIndex
            neighbours(3, triangleCount) = triangleCount - 1
        End If
    End Sub

    ''' <summary>
    ''' Rotates values(offset) to values(offset+count-1) left in place by shift, so the entry at
    ''' position shift becomes entry 0, moving each element once along cycles.
    ''' </summary>
    Public Sub RotateRange(ByRef count As Integer, ByRef values() As Integer, ByVal offset As Integer, ByRef shift As Integer)
        Dim target As Integer = 0, start As Integer = 0, moveIndex As Integer = 0, source As Integer = 0, saved As Integer = 0
        ' A negative shift wraps, so -1 with count 5 becomes 4; a shift that is a multiple of
        ' count leaves the array untouched.
        Dim shiftAmount As Integer = shift Mod count
        If shiftAmount < 0 Then shiftAmount = shiftAmount + count
        If shiftAmount <> 0 Then
            Dim cycleLength As Integer
            Dim commonDivisor As Integer = count
            Dim nextDivisor As Integer = shiftAmount
            Dim remainder As Integer
            ' Euclid's algorithm leaves gcd(count, shift) in commonDivisor; each of that many
            ' cycles moves count/gcd - 1 entries plus the saved one.
            Do
                remainder = commonDivisor Mod nextDivisor
                commonDivisor = nextDivisor
                nextDivisor = remainder
            Loop While remainder > 0
            cycleLength = CInt(count / commonDivisor - 1)
            ' Worked: count 6 and shift 4 give gcd 2; the cycle from 0 sets v0 = old v4, v4 = old
            ' v2 and v2 = old v0, so new(i) = old((i+4) mod 6).
            For start = 0 To commonDivisor - 1
                saved = values(start + offset)
                target = start
                For moveIndex = 1 To cycleLength
                    source = target + shiftAmount
                    If source >= count Then source = source - count
                    values(target + offset) = values(source + offset)
                    target = source
                Next
                values(target + offset) = saved
            Next
        End If
    End Sub

    ''' <summary>
    ''' Covers the rotated boundary with horizontal rows of nodes spaced spacing apart, from the top
    ''' vertex ys(0) down to ys(lowIndex), and stores each node back in unrotated coordinates.
    ''' Between consecutive rows it records zipper triangles in segments. It also collects outline
    ''' nodes, with first-end nodes growing upward from slot 0 (head) and last-end nodes growing
    ''' down from lastSlot (tail); at the end, the tail is appended after the head.
    ''' </summary>
    Public Sub InterpolateSegments(ByRef pointCount As Integer, ByRef xs() As Double, ByVal xOffset As Integer, ByRef ys() As Double, ByVal yOffset As Integer, ByRef spacing As Double, ByRef lowIndex As Integer, ByRef cosA As Double, ByRef sinA As Double, ByRef linkCount As Integer, ByRef nodeCount As Integer, ByRef segmentCount As Integer, ByRef maxNodes As Integer, ByRef maxSegments As Integer, ByRef lastSlot As Integer, ByRef nodes(,) As Double, ByRef segments(,) As Integer, ByRef orderCount As Integer, ByRef order() As Integer, ByVal orderOffset As Integer)
        Dim upperIndex As Integer = 0, head As Integer = 0, lastNode As Integer = 0, prevFirst As Integer = 0, row As Integer = 0
        Dim firstNode As Integer = 0, prevLast As Integer = 0, lowerIndex As Integer = 0, stepCount As Integer = 0, tail As Integer = 0
        Dim rightX As Double = 0, prevLeft As Double = 0, position As Double = 0, prevRight As Double = 0, rowY As Double = 0
        Dim upperEnd As Integer
        ' Rows are centred in the height: with top 10, bottom 0 and spacing 3, rowCount is 3, the
        ' leftover 1 is split, and rows fall at 9.5, 6.5, 3.5 and 0.5.
        Dim rowCount As Integer = CInt(Int((ys(0 + yOffset) - ys(lowIndex + yOffset)) / spacing))
        Dim lowerStart, upperCursor, index, upperStart, apex, lowerEnd As Integer
        Dim upperPos, rowCos, maxLeft, minRight, rowSin, lowerPos, leftX As Double

        rowY = ys(0 + yOffset) - 0.5 * (ys(0 + yOffset) - ys(lowIndex + yOffset) - rowCount * spacing)
        lowerIndex = 0
        upperIndex = pointCount
        For row = 0 To rowCount
            ' lowerIndex walks forward along one side and upperIndex backward along the other
            ' until each brackets rowY; neither moves back as the rows descend.
            Do While ys(lowerIndex + 1 + yOffset) > rowY
                lowerIndex += 1
            Loop
            Do While ys(upperIndex - 1 + yOffset) > rowY
                upperIndex -= 1
            Loop
            ' Linear interpolation along each bracketing edge gives the row's two crossing
            ' positions.
            leftX = xs(lowerIndex + xOffset) + (xs(lowerIndex + 1 + xOffset) - xs(lowerIndex + xOffset)) * (rowY - ys(lowerIndex + yOffset)) / (ys(lowerIndex + 1 + yOffset) - ys(lowerIndex + yOffset))
            rightX = xs(upperIndex + xOffset) + (xs(upperIndex - 1 + xOffset) - xs(upperIndex + xOffset)) * (rowY - ys(upperIndex + yOffset)) / (ys(upperIndex - 1 + yOffset) - ys(upperIndex + yOffset))
            ' Nodes are centred between the crossings: leftX 1, rightX 8 and spacing 3 give
            ' stepCount 2 and nodes at 1.5, 4.5 and 7.5.
            stepCount = CInt(Int((rightX - leftX) / spacing))
            position = leftX + 0.5 * (rightX - leftX - stepCount * spacing)
            ' ErrorCode 3 reports that this row would overflow maxNodes; nodes from earlier rows
            ' stay counted.
            If nodeCount + stepCount + 1 > maxNodes Then
                ErrorCode = 3
                Return
            End If
            rowCos = cosA * rowY
            rowSin = sinA * rowY
            firstNode = nodeCount + 1
            ' From here, leftX and (below) rightX hold the end node positions rather than the
            ' boundary crossings, for comparison with the next row.
            leftX = position
            For index = 0 To stepCount
                nodeCount = nodeCount + 1
                ' Rotates (position, rowY) back to the original frame; BuildSegments later
                ' recovers rowY from such a node as sinA*x + cosA*y.
                nodes(1, nodeCount) = cosA * position + rowSin
                nodes(2, nodeCount) = rowCos - sinA * position
                position += spacing
            Next
            lastNode = nodeCount
            rightX = position - spacing
            ' A single row makes no triangles; order gets only its last node, and orderCount is 0.
            If rowCount = 0 Then
                orderCount = 0
                order(0 + orderOffset) = nodeCount
                Return
            End If

            ' The top row seeds both stacks: its first node goes to head slot 0, and all its nodes
            ' are pushed down from lastSlot, so slot lastSlot also holds the first node and the
            ' finished outline closes on it.
            If row = 0 Then
                head = 0
                order(head + orderOffset) = firstNode
                tail = lastSlot + 1
                For index = firstNode To lastNode
                    tail -= 1
                    order(tail + orderOffset) = index
                Next
            Else
                maxLeft = MaxOf2(leftX, prevLeft)
                minRight = MinOf2(rightX, prevRight)
                ' The row starting further right bounds the overlap on the left; on the other row,
                ' the start is the last node strictly left of that bound, found with Tolerance so
                ' that an exact alignment steps back one.
                If prevLeft = maxLeft Then
                    lowerStart = prevFirst
                    position = (prevLeft - leftX) / spacing
                    ' Worked: prevLeft 5, leftX 1.5 and spacing 3 give position 1.17, index 1 and
                    ' a start at firstNode+1 (the node at 4.5); prevLeft 4.5 gives position
                    ' exactly 1, so index drops to 0.
                    index = CInt(Int(position + Tolerance))
                    If Math.Abs(position - index) <= Tolerance Then index -= 1
                    If index < 0 Then index = 0
                    upperStart = firstNode + index
                Else
                    upperStart = firstNode
                    position = (leftX - prevLeft) / spacing
                    index = CInt(Int(position + Tolerance))
                    If Math.Abs(position - index) <= Tolerance Then index -= 1
                    If index < 0 Then index = 0
                    lowerStart = prevFirst + index
                End If
                ' The right end mirrors this: the row ending further left bounds the overlap, and
                ' the other row's end is its first node strictly right of that bound.
                If prevRight = minRight Then
                    lowerEnd = prevLast
                    position = (rightX - prevRight) / spacing
                    index = CInt(Int(position + Tolerance))
                    If Math.Abs(position - index) <= Tolerance Then index -= 1
                    If index < 0 Then index = 0
                    upperEnd = lastNode - index
                Else
                    upperEnd = lastNode
                    position = (prevRight - rightX) / spacing
                    index = CInt(Int(position + Tolerance))
                    If Math.Abs(position - index) <= Tolerance Then index -= 1
                    If index < 0 Then index = 0
                    lowerEnd = prevLast - index
                End If

                ' Zipper: two cursors walk the previous row (index) and the current row
                ' (upperCursor); each step advances the one with the smaller position and records
                ' the triangle formed by the advanced node (apex), its successor and the other
                ' cursor.
                If lowerStart < lowerEnd Or upperStart < upperEnd Then
                    index = lowerStart
                    upperCursor = upperStart
                    lowerPos = prevLeft + (index - prevFirst) * spacing
                    upperPos = leftX + (upperCursor - firstNode) * spacing
                    Do
                        ' The current row wins ties, and it is always taken once the previous
                        ' row's cursor has reached lowerEnd.
                        If upperCursor < upperEnd And (upperPos <= lowerPos Or index = lowerEnd) Then
                            apex = upperCursor
                            upperCursor += 1
                            upperPos += spacing
                        Else
                            apex = index
                            index += 1
                            lowerPos += spacing
                        End If
                        ' Each triangle is checked against maxSegments as it is added; on
                        ' ErrorCode 9, the triangles already written stay counted.
                        segmentCount += 1
                        If segmentCount > maxSegments Then
                            ErrorCode = 9
                            Return
                        End If
                        segments(1, segmentCount) = index
                        segments(2, segmentCount) = apex
                        segments(3, segmentCount) = upperCursor
                    Loop While index < lowerEnd Or upperCursor < upperEnd
                End If

                ' The side where the outline steps inward supplies the skipped nodes: if the
                ' current row starts further right, the previous row's nodes after prevFirst up to
                ' lowerStart are pushed, then firstNode; otherwise the current row's nodes from
                ' upperStart back to firstNode are pushed.
                If prevLeft < leftX Then
                    For index = prevFirst + 1 To lowerStart
                        head += 1
                        order(head + orderOffset) = index
                    Next
                    head += 1
                    order(head + orderOffset) = firstNode
                Else
                    For index = upperStart To firstNode Step -1
                        head += 1
                        order(head + orderOffset) = index
                    Next
                End If
                ' The last end does the same onto the tail stack, which grows downward.
                If prevRight > rightX Then
                    For index = prevLast - 1 To lowerEnd Step -1
                        tail -= 1
                        order(tail + orderOffset) = index
                    Next
                    tail -= 1
                    order(tail + orderOffset) = lastNode
                Else
                    For index = upperEnd To lastNode
                        tail -= 1
                        order(tail + orderOffset) = index
                    Next
                End If
            End If
            ' Rows descend by one spacing, and this row becomes the previous row for the next
            ' pass.
            rowY -= spacing
            prevFirst = firstNode
            prevLast = lastNode
            prevLeft = leftX
            prevRight = rightX
        Next

        ' The bottom row closes the outline: a single node has already been pushed on both stacks,
        ' so one tail copy is dropped; otherwise its interior nodes go on the head.
        If stepCount = 0 Then
            tail += 1
        Else
            For index = firstNode + 1 To lastNode - 1
                head += 1
                order(head + orderOffset) = index
            Next
        End If
        ' ErrorCode 10 means the head and tail stacks met inside the lastSlot+1 slots.
        If tail <= head Then
            ErrorCode = 10
            Return
        End If
        ' Copying tail to lastSlot after the head reverses the far side into walking order, so
        ' order entries 0 to orderCount run down one side, across the bottom and up the other,
        ' ending on the top row's first node.
        For index = tail To lastSlot
            head += 1
            order(head + orderOffset) = order(index + orderOffset)
        Next
        orderCount = head
    End Sub
End Class
