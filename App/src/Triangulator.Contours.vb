' Works on a planar subdivision stored as columns of a links table, where row 1 holds a node, row
' 2 the owning region, row 3 the next entry around that region, and row 4 the paired neighbour
' entry, with node positions in coords. TraceContour cuts a region along the horizontal line
' through one of its nodes. RebuildAdjacency swaps the shared diagonal of two triangles in
' separate vertex and neighbour tables. SolveOffsets derives a weight per region from point lists
' and keeps splitting regions whose weight it has flagged negative. ComputeIntegral scores a
' segment against one edge. All four methods report failure through the shared ErrorCode, and
' callers here test it after each nested call before going on.
Partial Friend Class Triangulator

    ''' <summary>
    ''' Splits the owner region of element along the horizontal line through its node. It looks for
    ''' the nearest crossing left and right of that node, adds two nodes at nodeCount+2 and
    ''' nodeCount+3, and adds link entries elementCount+3 to elementCount+5. Error codes: 3 means no
    ''' node room, 5 means no link room, 218 means one side has no crossing, and 219 means the value
    ''' from VertexAngle is out of range.
    ''' </summary>
    Public Sub TraceContour(ByRef element As Int32, ByRef lowerBound As Double, ByRef upperBound As Double, ByRef nodeCount As Int32, ByRef elementCount As Int32, ByRef nodeLimit As Int32, ByRef elementLimit As Int32, ByRef levelCount As Int32, ByRef stackSize As Int32, ByRef coords As Double(,), ByRef firstEdge As Int32(), ByRef links As Int32(,), ByRef areas As Double(), ByRef stack As Int32(), ByVal stackOffset As Int32, ByRef workValues As Double())
        Dim nodeB As Int32, visitEdge As Int32, oldEdge As Int32, newEdge As Int32
        Dim leftSlope As Double, rightSlope As Double, rightY As Double, leftY As Double
        Dim rowOwner, rowNeighbor As Int32
        ' The four row numbers name the links rows used throughout: 1 the node of an entry, 2 its
        ' owning region, 3 the next entry around the owner, and 4 the neighbour entry. A neighbour
        ' of zero or less is treated as none further down.
        Dim rowNode As Int32 = 1
        rowOwner = 2
        Dim rowNext As Int32 = 3
        rowNeighbor = 4
        ' Both room checks run before anything is written, so a failure with 3 or 5 leaves coords
        ' and links exactly as they were.
        If ((nodeCount + 3) > nodeLimit) Then
            ErrorCode = 3
            Exit Sub
        End If
        If ((elementCount + 5) > elementLimit) Then
            ErrorCode = 5
            Exit Sub
        End If
        Dim leftNext, node, nextEdge, rightEdge, leftEdge, startEdge As Int32
        ' The owner's boundary is a closed cycle reached from firstEdge(owner) by following row 3
        ' until the start entry comes round again; both scans below rely on that cycle closing.
        Dim owner As Int32 = links(rowOwner, element)
        node = links(rowNode, element)
        Dim edge, thirdNode, rightNext, newThird, newFirst, newSecond As Int32
        Dim prevX, rightX, cutX, maxStep, slope, leftX As Double
        Dim baseX As Double = coords(1, node)
        Dim currX, prevY, lowY As Double
        Dim baseY As Double = coords(2, node)
        maxStep = 0.0R
        ' First scan: one lap of the owner's cycle, comparing each node's y with the previous one
        ' to get the largest vertical step of the whole boundary.
        startEdge = firstEdge(owner)
        edge = startEdge
        prevY = coords(2, links(rowNode, edge))
        Dim highY, currY As Double
        Do
            edge = links(rowNext, edge)
            currY = coords(2, links(rowNode, edge))
            ' maxStep is built, through MaxOf2, from the absolute vertical steps between consecutive
            ' cycle nodes. It sets the width of the band below.
            maxStep = MaxOf2(maxStep, Math.Abs((currY - prevY)))
            prevY = currY
        Loop While (edge <> startEdge)
        ' The band around the cut line scales with the boundary's own height steps. For example,
        ' with maxStep 10 and Tolerance 0.001 the band runs from baseY - 0.01 to baseY + 0.01, and
        ' a vertex inside it counts as lying on the line.
        lowY = (baseY - (Tolerance * maxStep))
        highY = (baseY + (Tolerance * maxStep))
        leftEdge = 0
        rightEdge = 0
        leftX = 0.0R
        rightX = 0.0R
        ' Second scan: the same lap again, now taking each boundary edge as a pair from the
        ' previous vertex to the current one.
        startEdge = firstEdge(owner)
        edge = startEdge
        node = links(rowNode, edge)
        prevX = coords(1, node)
        prevY = coords(2, node)
        Do
            nextEdge = links(rowNext, edge)
            node = links(rowNode, nextEdge)
            currX = coords(1, node)
            currY = coords(2, node)
            Dim crossFlag As Int32
            ' An edge that rises through the top of the band is a candidate for the crossing on
            ' the right of the base node; any other edge goes on to the falling test below.
            If ((prevY <= highY) And (currY > highY)) Then
                crossFlag = 0
            Else
                crossFlag = 1
            End If
            If (crossFlag = 0) Then
                ' When the lower end of the rising edge is already in the band, that vertex itself
                ' is the crossing and no intersection is computed.
                If (prevY >= lowY) Then
                    If (prevX > baseX) Then
                        Dim rightFlag As Int32
                        ' The nearest crossing on the right is the one with the smallest x above
                        ' baseX; the first candidate is always taken because rightEdge starts at
                        ' 0.
                        If ((prevX < rightX) Or (rightEdge = 0)) Then
                            rightFlag = 0
                        Else
                            rightFlag = 1
                        End If
                        If (rightFlag = 0) Then
                            rightEdge = edge
                            rightX = prevX
                            rightY = prevY
                            rightSlope = ((currX - prevX) / (currY - prevY))
                        ElseIf (prevX = rightX) Then
                            slope = ((currX - prevX) / (currY - prevY))
                            If (slope < rightSlope) Then
                                rightEdge = edge
                                rightY = prevY
                                rightSlope = slope
                            End If
                        End If
                    End If
                Else
                    ' The edge starts below the band, so its intersection with y = baseY is used.
                    ' For example, from (0, -2) to (4, 2) with baseY 0: cutX = (0 + 2) * 4 / 4 + 0
                    ' = 2.
                    cutX = ((((baseY - prevY) * (currX - prevX)) / (currY - prevY)) + prevX)
                    If (cutX > baseX) Then
                        Dim rightCutFlag As Int32
                        If ((cutX < rightX) Or (rightEdge = 0)) Then
                            rightCutFlag = 0
                        Else
                            rightCutFlag = 1
                        End If
                        If (rightCutFlag = 0) Then
                            rightEdge = edge
                            rightX = cutX
                            rightY = baseY
                        End If
                    End If
                End If
            Else
                ' Mirror of the rising case: an edge that falls through the top of the band is a
                ' candidate for the crossing on the left of the base node.
                Dim downFlag As Int32
                If ((prevY > highY) And (currY <= highY)) Then
                    downFlag = 0
                Else
                    downFlag = 1
                End If
                If (downFlag = 0) Then
                    ' Here the lower end is the current vertex, so an in-band current vertex is
                    ' used directly as the left crossing.
                    If (currY >= lowY) Then
                        If (currX < baseX) Then
                            Dim leftFlag As Int32
                            ' The nearest crossing on the left is the one with the largest x below
                            ' baseX; leftEdge = 0 makes the first candidate always stick.
                            If ((currX > leftX) Or (leftEdge = 0)) Then
                                leftFlag = 0
                            Else
                                leftFlag = 1
                            End If
                            If (leftFlag = 0) Then
                                leftEdge = edge
                                leftX = currX
                                leftY = currY
                                leftSlope = ((currX - prevX) / (currY - prevY))
                            ElseIf (currX = leftX) Then
                                slope = ((currX - prevX) / (currY - prevY))
                                If (slope > leftSlope) Then
                                    leftEdge = edge
                                    leftY = currY
                                    leftSlope = slope
                                End If
                            End If
                        End If
                    Else
                        ' Same straight-line intersection as on the right. For example, from (5,
                        ' 3) to (1, -1) with baseY 0: cutX = (0 - 3) * (1 - 5) / (-1 - 3) + 5 = 2.
                        cutX = ((((baseY - prevY) * (currX - prevX)) / (currY - prevY)) + prevX)
                        If (cutX < baseX) Then
                            Dim leftCutFlag As Int32
                            If ((cutX > leftX) Or (leftEdge = 0)) Then
                                leftCutFlag = 0
                            Else
                                leftCutFlag = 1
                            End If
                            If (leftCutFlag = 0) Then
                                leftEdge = edge
                                leftX = cutX
                                leftY = baseY
                            End If
                        End If
                    End If
                End If
            End If
            edge = nextEdge
            prevX = currX
            prevY = currY
        Loop While (edge <> startEdge)
        Dim foundFlag As Int32
        ' A cut needs a crossing on both sides of the base node; if either scan side found none,
        ' the routine stops with 218 and no link has been touched.
        If ((leftEdge = 0) Or (rightEdge = 0)) Then
            foundFlag = 0
        Else
            foundFlag = 1
        End If
        If (foundFlag = 0) Then
            ErrorCode = 218
            Exit Sub
        End If
        ' The successors of both crossing edges are saved now because the relinking below
        ' overwrites leftEdge's row 3 and may overwrite rightEdge's.
        leftNext = links(rowNext, leftEdge)
        rightNext = links(rowNext, rightEdge)
        ' The two new node positions are stored here, before the 219 check, so a 219 exit leaves
        ' these coords slots written but nodeCount unchanged.
        coords(1, (nodeCount + 2)) = leftX
        coords(2, (nodeCount + 2)) = leftY
        coords(1, (nodeCount + 3)) = rightX
        coords(2, (nodeCount + 3)) = rightY
        ' Three consecutive link entries past elementCount are claimed for the two cut points and
        ' a second copy of the base node.
        newFirst = (elementCount + 3)
        newSecond = (elementCount + 4)
        newThird = (elementCount + 5)
        ' The value VertexAngle gives for the left point, base node and right point must lie within Center ±
        ' Tolerance, or the routine stops with 219 before any link is rewritten.
        areas(newSecond) = VertexAngle(leftX, leftY, baseX, baseY, rightX, rightY)
        Dim areaFlag As Int32
        If ((areas(newSecond) < (Center - Tolerance)) Or ((Center + Tolerance) < areas(newSecond))) Then
            areaFlag = 0
        Else
            areaFlag = 1
        End If
        If (areaFlag = 0) Then
            ErrorCode = 219
            Exit Sub
        End If
        ' newFirst gets the left crossing point; the rest of the new entries are filled by the
        ' steps reached through L1.
        links(rowNode, newFirst) = (nodeCount + 2)
        GoTo L1
L0:
        Dim state As Int32
        ' Each pass decodes state with Xor and runs one case, which writes a few link fields or
        ' makes one call and then sets the next state; the pass that reaches L3 ends the sequence.
        state = state Xor 202
        Select Case state
            Case -208
                ' Only a positive neighbour is a real entry, so the back-pointer from that
                ' neighbour to rightEdge is written only then.
                If (links(rowNeighbor, rightEdge) <= 0) Then
                    GoTo L3
                End If
                links(rowNeighbor, links(rowNeighbor, rightEdge)) = rightEdge
                state = Errors.x(112)
                GoTo L0
            Case -207
                ' When newThird's successor is no longer visitEdge, control goes to L2, which
                ' restores leftNext instead of finishing the rewrite.
                If (links(rowNext, newThird) <> visitEdge) Then
                    GoTo L2
                End If
                links(rowNext, leftEdge) = leftNext
                state = -15
                GoTo L0
            Case -206
                ' Together the cases chain the new entries in the owner's cycle as leftEdge,
                ' newFirst at the left point, newSecond at the base node, newThird at the right
                ' point, then rightNext; all three keep owner.
                links(rowOwner, newFirst) = owner
                links(rowNext, newFirst) = newSecond
                state = -16
                GoTo L0
            Case -205
                ' visitEdge is cleared before VisitNode runs on newSecond, and the cases after it
                ' test and use the visitEdge value the call leaves behind.
                visitEdge = 0
                VisitNode(newSecond, lowerBound, upperBound, nodeCount, elementCount, nodeLimit, elementLimit, levelCount, stackSize, coords, links, areas, visitEdge, newEdge, stack, stackOffset, workValues)
                state = -5
                GoTo L0
            Case -204
                ' newFirst and newSecond start with neighbour 0, which the rest of the code reads
                ' as having no paired entry.
                links(rowNeighbor, newSecond) = 0
                links(rowNode, newThird) = (nodeCount + 3)
                state = -13
                GoTo L0
            Case -203
                node = links(rowNode, rightNext)
                ' newThird's value is taken over the base node, the right point and the node of
                ' rightNext, the corner that follows it in the cycle.
                areas(newThird) = VertexAngle(baseX, baseY, rightX, rightY, coords(1, node), coords(2, node))
                state = -7
                GoTo L0
            Case -202
                links(rowNeighbor, newThird) = links(rowNeighbor, rightEdge)
                links(rowNext, leftEdge) = newFirst
                state = -3
                GoTo L0
            Case -201
                node = links(rowNode, leftEdge)
                ' newFirst's value is taken over the node of leftEdge, the left point and the base
                ' node, the corner that precedes it in the cycle.
                areas(newFirst) = VertexAngle(coords(1, node), coords(2, node), leftX, leftY, baseX, baseY)
                state = -1
                GoTo L0
            Case -200
                links(rowOwner, newSecond) = owner
                links(rowNext, newSecond) = newThird
                state = -2
                GoTo L0
            Case -199
                links(rowOwner, newThird) = owner
                links(rowNext, newThird) = rightNext
                state = -4
                GoTo L0
            Case -198
                links(rowNeighbor, newFirst) = 0
                links(rowNode, newSecond) = links(rowNode, element)
                state = -14
                GoTo L0
            Case -197
                ' rightEdge is re-pointed into visitEdge and takes newThird's neighbour, which
                ' newThird itself copied from rightEdge.
                links(rowNext, rightEdge) = visitEdge
                links(rowNeighbor, rightEdge) = links(rowNeighbor, newThird)
                state = -6
                GoTo L0
            Case -196
                GoTo L3
        End Select
L1:
        state = ArrayRoutines.ShiftTable(152)
        GoTo L0
' If leftEdge now leads to visitEdge, the saved leftNext is hung after visitEdge; otherwise
' leftEdge's own successor is put back.
L2:
        If (links(rowNext, leftEdge) = visitEdge) Then
            links(rowNext, visitEdge) = leftNext
        Else
            links(rowNext, leftEdge) = leftNext
        End If
L3:
        ' The second rewrite runs only while ErrorCode is still 0, so any error left by VisitNode
        ' skips it.
        If ((If(ErrorCode = 0, 0, 1)) = 0) Then
            ' Two more entries are claimed after elementCount grows by two. For example,
            ' elementCount 40 becomes 42, so oldEdge is 41 and newEdge is 42.
            elementCount = (elementCount + 2)
            GoTo L5
L4:
            Dim state2 As Int32
            ' Same Xor-decoded dispatch as above; every case but the one that jumps to L6 or L7
            ' sets state2 and loops back.
            state2 = state2 Xor 214
            Select Case state2
                Case -211
                    newEdge = elementCount
                    state2 = -18
                    GoTo L4
                Case -210
                    links(rowNeighbor, newEdge) = links(rowNeighbor, visitEdge)
                    state2 = -31
                    GoTo L4
                Case -209
                    ' newEdge takes nodeB, the node of visitEdge, along with owner and visitEdge's
                    ' former successor and neighbour.
                    links(rowNode, newEdge) = nodeB
                    state2 = -22
                    GoTo L4
                Case -208
                    ' element is followed by newEdge and visitEdge by oldEdge, so each of the pair
                    ' gains a follower that starts at the other's node.
                    links(rowNext, element) = newEdge
                    state2 = -17
                    GoTo L4
                Case -207
                    links(rowOwner, newEdge) = owner
                    state2 = -30
                    GoTo L4
                Case -206
                    oldEdge = (elementCount - 1)
                    state2 = -5
                    GoTo L4
                Case -205
                    ' When oldEdge has no real neighbour, the back-pointer at L6 is skipped and
                    ' control goes straight to L7.
                    If (links(rowNeighbor, oldEdge) <= 0) Then
                        GoTo L7
                    End If
                    state2 = -24
                    GoTo L4
                Case -204
                    links(rowNext, oldEdge) = links(rowNext, element)
                    state2 = -19
                    GoTo L4
                Case -203
                    nodeB = links(rowNode, visitEdge)
                    state2 = -21
                    GoTo L4
                Case -202
                    ' element and visitEdge become each other's neighbour, which is why oldEdge
                    ' and newEdge first take over the neighbours they had before.
                    links(rowNeighbor, visitEdge) = element
                    state2 = -27
                    GoTo L4
                Case -201
                    links(rowNeighbor, element) = visitEdge
                    state2 = -32
                    GoTo L4
                Case -200
                    node = links(rowNode, element)
                    state2 = -29
                    GoTo L4
                Case -199
                    links(rowNext, visitEdge) = oldEdge
                    state2 = -20
                    GoTo L4
                Case -198
                    ' oldEdge inherits element's old neighbour, along with element's node, owner
                    ' and successor, so the entry beyond it must be pointed back at oldEdge.
                    links(rowNeighbor, oldEdge) = links(rowNeighbor, element)
                    state2 = -8
                    GoTo L4
                Case -197
                    links(rowNext, newEdge) = links(rowNext, visitEdge)
                    state2 = Errors.x(104)
                    GoTo L4
                Case -196
                    links(rowOwner, oldEdge) = owner
                    state2 = -25
                    GoTo L4
                Case -195
                    links(rowNode, oldEdge) = node
                    state2 = -7
                    GoTo L4
                Case -194
                    GoTo L6
            End Select
L5:
            state2 = ArrayRoutines.MaskValue(183)
            GoTo L4
L6:
            ' oldEdge's inherited neighbour is made to point back at oldEdge so the neighbour
            ' pairing stays two-way.
            links(rowNeighbor, links(rowNeighbor, oldEdge)) = oldEdge
L7:
            ' Same two-way repair for newEdge, again only when its inherited neighbour is a real
            ' entry.
            If (links(rowNeighbor, newEdge) > 0) Then
                links(rowNeighbor, links(rowNeighbor, newEdge)) = newEdge
            End If
            ' thirdNode is the node of oldEdge's successor, so oldEdge's value covers nodeB, node
            ' and the next corner along its cycle.
            thirdNode = links(rowNode, links(rowNext, oldEdge))
            ' The new pieces' values from VertexAngle are subtracted from their parents, so each parent plus
            ' its piece keeps the earlier total. For example, 6 - 2 leaves 4.
            areas(oldEdge) = VertexAngle(coords(1, nodeB), coords(2, nodeB), coords(1, node), coords(2, node), coords(1, thirdNode), coords(2, thirdNode))
            areas(element) = (areas(element) - areas(oldEdge))
            ' The same calculation for newEdge, with node and nodeB in the opposite order and the
            ' node after newEdge as the third corner.
            thirdNode = links(rowNode, links(rowNext, newEdge))
            areas(newEdge) = VertexAngle(coords(1, node), coords(2, node), coords(1, nodeB), coords(2, nodeB), coords(1, thirdNode), coords(2, thirdNode))
            areas(visitEdge) = (areas(visitEdge) - areas(newEdge))
        End If
    End Sub

    ''' <summary>
    ''' Swaps the shared diagonal of two triangles, given as columns with corner rows 1 to 3. The
    ''' swap happens only when DiagonalTest returns 1. Outer neighbours that are at or below limit and not yet
    ''' queued are pushed onto the list threaded through marks.
    ''' </summary>
    Public Sub RebuildAdjacency(ByRef columns As Int32(), ByRef rows As Int32(), ByRef limit As Int32, ByRef listHead As Int32, ByRef count As Int32, ByRef coords As Double(,), ByRef vertexTable As Int32(,), ByRef neighborTable As Int32(,), ByRef marks As Int32(), ByVal markOffset As Int32)
        Dim nextRow2 As Int32, nextRow1 As Int32, neighbor As Int32, vertexB As Int32, vertexC As Int32, vertexA As Int32, vertexD As Int32, prevRow1 As Int32, prevRow2 As Int32
        ' The neighbour across triangle 1's side at rows(1) is read first because that table cell
        ' is overwritten in the rewrite at the end.
        Dim savedNeighbor As Int32 = neighborTable(rows(1), columns(1))
        GoTo L3
L0:
        Dim side, tempA, tempB, tempC, state As Int32
        ' state and dispatch are decoded by Xor on each pass; dispatch picks between re-entry
        ' points, and state picks which single read or test runs next.
        state = state Xor 216
        GoTo L2
L1:
        Dim state2, dispatch As Int32
        dispatch = dispatch Xor 212
        Select Case dispatch
            Case 206
                Select Case state
                    Case 208
                        GoTo L4
                    Case 209
                        GoTo L5
                    Case 210
                        GoTo L6
                    Case 211
                        GoTo L7
                    Case 212
                        GoTo L8
                    Case 213
                        GoTo L9
                    Case 214
                        GoTo L10
                    Case 215
                        GoTo L11
                    Case 216
                        GoTo L12
                    Case 217
                        GoTo L13
                    Case 218
                        GoTo L14
                    Case 219
                        GoTo L15
                End Select
                dispatch = 27
                GoTo L1
            Case 207
                GoTo L3
            Case 208
                GoTo L0
        End Select
L2:
        dispatch = ArrayRoutines.MaskValue(187)
        GoTo L1
L3:
        state = StateHelper.c(129)
        dispatch = 4
        GoTo L1
L4:
        ' The row after rows(1) is requested with bounds 1 and 3, the corner rows of a triangle.
        ' For example, rows(1) = 2 asks for row 3.
        tempC = (rows(1) + 1)
        tempB = 1
        tempA = 3
        nextRow1 = NextCyclicIndex(tempC, tempB, tempA)
        state = 14
        GoTo L0
L5:
        ' The four corners go to DiagonalTest in the order D, B, C, A; any result other than 1
        ' jumps to the end, leaving both vertex and neighbour tables unchanged.
        If (DiagonalTest(coords(1, vertexD), coords(2, vertexD), coords(1, vertexB), coords(2, vertexB), coords(1, vertexC), coords(2, vertexC), coords(1, vertexA), coords(2, vertexA)) <> 1) Then
            GoTo L19
        End If
        state = 15
        GoTo L0
L6:
        tempC = (rows(2) + 1)
        tempB = 1
        tempA = 3
        nextRow2 = NextCyclicIndex(tempC, tempB, tempA)
        state = 0
        GoTo L0
L7:
        ' vertexD is the corner of triangle 2 in the row before rows(2), the corner that belongs
        ' to triangle 2 alone.
        vertexD = vertexTable(prevRow2, columns(2))
        state = 9
        GoTo L0
L8:
        ' savedNeighbor's mark is set to -1, the value the queueing loop below looks for.
        marks((savedNeighbor + markOffset - 1)) = -1
        state = StateHelper.c(135)
        GoTo L0
L9:
        ' vertexC is triangle 1's corner in the row before rows(1), and vertexA, read elsewhere,
        ' is the corner at rows(1) itself.
        vertexC = vertexTable(prevRow1, columns(1))
        state = 11
        GoTo L0
L10:
        tempA = (rows(2) - 1)
        tempB = 1
        tempC = 3
        prevRow2 = NextCyclicIndex(tempA, tempB, tempC)
        state = 10
        GoTo L0
L11:
        ' side 1 of the loop uses this neighbour across triangle 1's previous row; the loop reads
        ' sides 2 to 4 itself.
        neighbor = neighborTable(prevRow1, columns(1))
        state = 3
        GoTo L0
L12:
        vertexA = vertexTable(rows(1), columns(1))
        state = 2
        GoTo L0
L13:
        tempA = (rows(1) - 1)
        tempB = 1
        tempC = 3
        prevRow1 = NextCyclicIndex(tempA, tempB, tempC)
        state = 8
        GoTo L0
L14:
        vertexB = vertexTable(nextRow1, columns(1))
        state = 13
        GoTo L0
L15:
        ' Sides 1 to 4 are the four outer sides of the two triangles: rows prevRow1 and nextRow1
        ' of column 1, then prevRow2 and nextRow2 of column 2.
        side = 1
        Do
            If (side = 2) Then
                neighbor = neighborTable(nextRow1, columns(1))
            ElseIf (side = 3) Then
                neighbor = neighborTable(prevRow2, columns(2))
            ElseIf (side = 4) Then
                neighbor = neighborTable(nextRow2, columns(2))
            End If
            ' A neighbour is pushed only when it is at or below limit and its mark is -1; pushing
            ' overwrites the mark, so no entry is queued twice. For example, listHead 7 and
            ' neighbour 12 give marks(12) = 7 and listHead 12.
            If ((neighbor <= limit) AndAlso (marks((neighbor + markOffset - 1)) = -1)) Then
                marks((neighbor + markOffset - 1)) = listHead
                listHead = neighbor
            End If
            side = (side + 1)
        Loop While (side <= 4)
        ' Triangle 1's nextRow1 corner becomes vertexD; the rest of the rewrite runs through L17
        ' and L16.
        vertexTable(nextRow1, columns(1)) = vertexD
        GoTo L17
L16:
        state2 = state2 Xor 215
        ' The remaining cases set triangle 2's nextRow2 corner to vertexC, swap the outer
        ' neighbours between the two triangles, and give each triangle the other as its neighbour
        ' across the new diagonal.
        Select Case state2
            Case 216
                vertexTable(nextRow2, columns(2)) = vertexC
                state2 = Errors.x(93)
                GoTo L16
            Case 217
                neighborTable(nextRow1, columns(1)) = savedNeighbor
                state2 = 11
                GoTo L16
            Case 218
                neighborTable(rows(1), columns(1)) = neighborTable(nextRow2, columns(2))
                state2 = 12
                GoTo L16
            Case 219
                neighborTable(rows(2), columns(2)) = neighborTable(nextRow1, columns(1))
                state2 = 14
                GoTo L16
            Case 220
                GoTo L18
        End Select
L17:
        state2 = ArrayRoutines.ShiftTable(163)
        GoTo L16
L18:
        neighborTable(nextRow2, columns(2)) = columns(1)
L19:
    End Sub

    Public Sub SolveOffsets(ByRef useWeights As Boolean, ByRef relaxation As Double, ByRef blend As Double, ByRef angleStep As Double, ByRef clipTolerance As Double, ByRef ratioLimit As Double, ByRef areaLimit As Int32, ByRef scaleFactor As Int32, ByRef nodeCount As Int32, ByRef regionCount As Int32, ByRef elementCount As Int32, ByRef nodeLimit As Int32, ByRef regionLimit As Int32, ByRef elementLimit As Int32, ByRef listLimit As Int32, ByRef workLimit As Int32, ByRef coords As Double(,), ByRef regionIndex As Int32(), ByRef regionEdge As Int32(), ByRef links As Int32(,), ByRef edgeValues As Double(), ByRef nodeList As Int32(), ByVal nodeListOffset As Int32, ByRef listStart As Int32(), ByVal listStartOffset As Int32, ByRef targetValues As Double(), ByVal targetOffset As Int32, ByRef boundsX As Double(), ByVal boundsXOffset As Int32, ByRef boundsY As Double(), ByVal boundsYOffset As Int32, ByRef regionAreas As Double(), ByRef weights As Double(), ByRef indexWork As Int32(), ByVal indexWorkOffset As Int32, ByRef work As Double(), ByVal workOffset As Int32)
        Dim xStart As Int32, yStart As Int32, indexStart As Int32, extraStart As Int32, regionIndexStart As Int32, peakIndex As Int32, firstHit As Int32, secondHit As Int32
        Dim moment As Double, newWeight As Double, spread As Double, target As Double
        ' Rows 1 and 3 of links, held as Double and turned back into Int32 with CInt at each use.
        Dim nodeRow As Double = 1.0R
        Dim nextRow As Double = 3.0R
        Dim clipStart, polyX, polyY, extraOffset, node, item, cursor, fullSteps, region, stepIndex, indexBase, position, indexOffset, capacity, totalCount, peakStart, xOffset, firstNode As Int32
        Dim pointCount As Int32 = 0
        Dim prevEdge, secondNode, yOffset As Int32
        Dim cosA, scale, twiceStep, turnAngle, areaSum, shift, centerX, cross, deltaY, sweep, centerY, deltaX, momentSum, halfArea, currAngle, sumY, radius, fullTurn, sinA, sumX, prevAngle, relY, relX, currRelX, currRelY As Double
        Dim loopEnd1 As Int32 = regionCount
        region = 1
        If (region <> 0) Then
            GoTo L1
        End If
L0:
        ' pointCount is built, through MaxOf2, from the list lengths listStart(r+1) - listStart(r).
        ' listStart therefore needs regionCount+1 entries.
        pointCount = CInt(MaxOf2(pointCount, (listStart((region + 1 + listStartOffset - 1)) - listStart((region + listStartOffset - 1)))))
        region = (region + 1)
L1:
        If (region <= loopEnd1) Then
            GoTo L0
        End If
        Dim overflowFlag As Int32
        ' With weights in use, the index list must hold two entries per point of the longest list,
        ' otherwise ErrorCode becomes 6.
        If (useWeights And ((2 * pointCount) > listLimit)) Then
            overflowFlag = 0
        Else
            overflowFlag = 1
        End If
        If (overflowFlag = 0) Then
            ErrorCode = 6
            Exit Sub
        End If
        ' work holds one slot per region plus three blocks of pointCount + 1. For example, 4
        ' regions and 10 points need 4 + 30 + 2 = 36 slots.
        If (((regionCount + (3 * pointCount)) + 2) > workLimit) Then
            ErrorCode = 7
            Exit Sub
        End If
        indexOffset = 1
        ' Layout of work: slots 1 to regionCount keep one value per region, then x, y and extra
        ' blocks. With regionCount 4 and pointCount 10, x starts at 5, y at 16, extra at 27.
        xOffset = (regionCount + 1)
        yOffset = ((xOffset + pointCount) + 1)
        extraOffset = ((yOffset + pointCount) + 1)
        areaSum = 0.0R
        momentSum = 0.0R
        ' totalCount starts at -1, so a region keeps the first branch below only once totalCount
        ' has become 0.
        totalCount = -1
        peakStart = ((indexOffset + indexWorkOffset) - 1)
        Dim loopEnd2 As Int32 = regionCount
        region = 1
        If (region <> 0) Then
            GoTo L10
        End If
L2:
        Dim weightFlag As Int32
        If useWeights Then
            weightFlag = 0
        Else
            weightFlag = 1
        End If
        If (weightFlag = 0) Then
            target = targetValues((region + targetOffset - 1))
            SelectPeakIndex(region, target, nodeList, nodeListOffset, listStart, listStartOffset, boundsX, boundsXOffset, boundsY, boundsYOffset, totalCount, peakIndex, indexWork, peakStart)
        End If
        Dim pointEnd1, pointEnd2, loopEnd3, loopEnd5, stepEnd As Int32
        Dim pointX, pointY As Double
        Dim nodeArg As Int32
        ' A region with totalCount 0 gets weight 1 / target, a zero spread value and moment =
        ' weight * area, with no point work.
        If ((If(totalCount = 0, 0, 1)) = 0) Then
            weights(region) = (1.0R / target)
            work((region + workOffset - 1)) = 0.0R
            moment = (weights(region) * regionAreas(region))
        Else
            ' Otherwise the region's own list length is used, which is no more than the maximum
            ' the capacity checks were made for.
            pointCount = (listStart((region + 1 + listStartOffset - 1)) - listStart((region + listStartOffset - 1)))
            position = listStart((region + listStartOffset - 1))
            sumX = 0.0R
            sumY = 0.0R
            pointEnd1 = (pointCount - 1)
            cursor = 0
            If (cursor = 0) Then
                GoTo L4
            End If
L3:
            ' Each listed node's coords are copied into the x and y blocks, counting from offset
            ' 0, and summed for the mean.
            item = nodeList((position + nodeListOffset - 1))
            work((xOffset + cursor + workOffset - 1)) = coords(1, item)
            work((yOffset + cursor + workOffset - 1)) = coords(2, item)
            sumX += work((xOffset + cursor + workOffset - 1))
            sumY += work((yOffset + cursor + workOffset - 1))
            position = (position + 1)
            cursor = (cursor + 1)
L4:
            If (cursor <= pointEnd1) Then
                GoTo L3
            End If
            ' The plain mean of the listed points is the centre that every point is then shifted
            ' by.
            centerX = (sumX / pointCount)
            centerY = (sumY / pointCount)
            pointEnd2 = (pointCount - 1)
            cursor = 0
            If (cursor = 0) Then
                GoTo L6
            End If
L5:
            work((xOffset + cursor + workOffset - 1)) = (work((xOffset + cursor + workOffset - 1)) - centerX)
            work((yOffset + cursor + workOffset - 1)) = (work((yOffset + cursor + workOffset - 1)) - centerY)
            cursor = (cursor + 1)
L6:
            If (cursor <= pointEnd2) Then
                GoTo L5
            End If
            ' The first point is copied again after the last one, so the stored polygon is closed;
            ' the y copy is made in one of the cases below.
            work((xOffset + pointCount + workOffset - 1)) = work((xOffset + workOffset - 1))
            GoTo L8
L7:
            ' The cases compute the absolute start slots of the index, x, y and extra blocks that
            ' ComputeCentroidMoments needs.
            Dim state As Int32
            state = state Xor 208
            Select Case state
                Case -207
                    indexStart = ((indexOffset + indexWorkOffset) - 1)
                    state = -29
                    GoTo L7
                Case -206
                    work((yOffset + pointCount + workOffset - 1)) = work((yOffset + workOffset - 1))
                    state = Errors.x(104)
                    GoTo L7
                Case -205
                    state = -28
                    GoTo L7
                Case -204
                    extraStart = ((extraOffset + workOffset) - 1)
                    state = -25
                    GoTo L7
                Case -203
                    yStart = ((yOffset + workOffset) - 1)
                    state = -31
                    GoTo L7
                Case -202
                    xStart = ((xOffset + workOffset) - 1)
                    state = -27
                    GoTo L7
                Case -201
                    GoTo L9
            End Select
L8:
            state = StateCode(171)
            GoTo L7
L9:
            ' The call fills this region's moment, its weight and its slot in work, which the
            ' normalising and flagging steps below read.
            ComputeCentroidMoments(pointCount, work, xStart, work, yStart, centerX, centerY, regionAreas(region), useWeights, relaxation, target, totalCount, peakIndex, indexWork, indexStart, nodeList, nodeListOffset, boundsX, boundsXOffset, boundsY, boundsYOffset, coords, moment, weights(region), work((region + workOffset - 1)), work, extraStart)
        End If
        areaSum += regionAreas(region)
        momentSum += moment
        region = (region + 1)
L10:
        If (region <= loopEnd2) Then
            GoTo L2
        End If
        Dim blendFlag As Int32
        If useWeights Then
            blendFlag = 0
        Else
            blendFlag = 1
        End If
        If (blendFlag = 0) Then
            ' With weights, scale and shift blend the moment share with the area share. For
            ' example, blend 0.2, momentSum 4 and areaSum 10 give scale 0.2 and shift 0.02, so a
            ' weight of 3 becomes 0.62.
            scale = ((1.0R - blend) / momentSum)
            shift = (blend / areaSum)
        Else
            scale = (1.0R / momentSum)
            shift = 0.0R
        End If
        loopEnd3 = regionCount
        region = 1
        If (region <> 0) Then
            GoTo L12
        End If
L11:
        weights(region) = ((weights(region) * scale) + shift)
        ' A region is flagged for splitting by making its weight negative, only when both the
        ' ratio test and the scaled area test exceed their limits.
        If (((scale * work((region + workOffset - 1))) > (weights(region) * ratioLimit)) AndAlso (((scaleFactor * weights(region)) * regionAreas(region)) > areaLimit)) Then
            weights(region) = -weights(region)
        End If
        region = (region + 1)
L12:
        If (region <= loopEnd3) Then
            GoTo L11
        End If
        twiceStep = (2.0R * angleStep)
        ' fullTurn is twice Center and is the amount added when an angle wraps below the previous
        ' one.
        fullTurn = (2.0R * Center)
        ' fullSteps is the most points added while sweeping once round the centre. For example,
        ' fullTurn 6.3 and angleStep 0.5 give 12.
        fullSteps = CInt(Int(fullTurn / angleStep))
        totalCount = 0
        Dim loopEnd4 As Int32 = regionCount
        xOffset = 1
        loopEnd5 = loopEnd4
        region = 1
        If (region <> 0) Then
            GoTo L20
        End If
L13:
        If (weights(region) < 0.0R) Then
            Dim peakFlag As Int32
            If useWeights Then
                peakFlag = 0
            Else
                peakFlag = 1
            End If
            If (peakFlag = 0) Then
                target = targetValues((region + targetOffset - 1))
                SelectPeakIndex(region, target, nodeList, nodeListOffset, listStart, listStartOffset, boundsX, boundsXOffset, boundsY, boundsYOffset, totalCount, peakIndex, indexWork, indexStart)
            End If
            ' item is the first region index above the count held when this region started; the
            ' walk over split-off regions begins there.
            item = (regionCount + 1)
            position = region
            While True
                If (position > regionCount) Then
                    Exit While
                End If
                While True
                    ' The inner loop keeps splitting the same position while its weight stays
                    ' negative; a position whose weight turns non-negative moves the walk on.
                    If (weights(position) >= 0.0R) Then
                        Exit While
                    End If
                    pointCount = 0
                    sumX = 0.0R
                    sumY = 0.0R
                    ' The centre here is the mean of the region's cycle nodes, walked through
                    ' regionEdge and row 3 rather than through the point lists.
                    cursor = regionEdge(position)
                    Do
                        pointCount = (pointCount + 1)
                        node = links(CInt(nodeRow), cursor)
                        sumX += coords(1, node)
                        sumY += coords(2, node)
                        cursor = links(CInt(nextRow), cursor)
                    Loop While (cursor <> regionEdge(position))
                    centerX = (sumX / pointCount)
                    centerY = (sumY / pointCount)
                    ' capacity allows for every cycle node plus at most fullSteps added points,
                    ' and both limits are checked before the work blocks are filled.
                    capacity = (pointCount + fullSteps)
                    If (((totalCount + capacity) + 1) > listLimit) Then
                        ErrorCode = 6
                        Exit Sub
                    End If
                    If (((3 * capacity) + 2) > workLimit) Then
                        ErrorCode = 7
                        Exit Sub
                    End If
                    ' The blocks now start at slot 1, without the per-region slots, and are sized
                    ' by capacity.
                    yOffset = ((xOffset + capacity) + 1)
                    extraOffset = ((yOffset + capacity) + 1)
                    indexBase = (indexOffset + totalCount)
                    pointCount = 0
                    node = links(CInt(nodeRow), cursor)
                    relX = (coords(1, node) - centerX)
                    relY = (coords(2, node) - centerY)
                    work((xOffset + workOffset - 1)) = relX
                    work((yOffset + workOffset - 1)) = relY
                    prevAngle = Angle(relY, relX)
                    prevEdge = cursor
                    ' indexWork records which link entry each stored point came from, starting at
                    ' this region's offset indexBase.
                    indexWork((indexBase + indexWorkOffset - 1)) = cursor
                    Do
                        cursor = links(CInt(nextRow), cursor)
                        node = links(CInt(nodeRow), cursor)
                        currRelX = (coords(1, node) - centerX)
                        currRelY = (coords(2, node) - centerY)
                        currAngle = Angle(currRelY, currRelX)
                        ' Angles are made to increase along the cycle by adding a full turn when
                        ' the new angle is smaller than the previous one.
                        If (currAngle < prevAngle) Then
                            currAngle += fullTurn
                        End If
                        sweep = (currAngle - prevAngle)
                        ' A gap of at least two steps is split evenly. For example, sweep 0.5 and
                        ' angleStep 0.2 give Int(2.5) = 2 parts of 0.25, so one point is added at
                        ' prevAngle + 0.25.
                        If (sweep >= twiceStep) Then
                            node = CInt(Int(sweep / angleStep))
                            sweep /= node
                            deltaX = (currRelX - relX)
                            deltaY = (currRelY - relY)
                            cross = ((relX * deltaY) - (relY * deltaX))
                            turnAngle = prevAngle
                            stepEnd = (node - 1)
                            stepIndex = 1
                            If (stepIndex <> 0) Then
                                GoTo L15
                            End If
L14:
                            turnAngle += sweep
                            cosA = Math.Cos(turnAngle)
                            sinA = Math.Sin(turnAngle)
                            ' radius is where the ray from the centre at turnAngle meets the line
                            ' through the two vertices, using their cross product over the same
                            ' product with the ray direction.
                            radius = (cross / ((deltaY * cosA) - (deltaX * sinA)))
                            pointCount = (pointCount + 1)
                            work((xOffset + pointCount + workOffset - 1)) = (radius * cosA)
                            work((yOffset + pointCount + workOffset - 1)) = (radius * sinA)
                            ' An added point is stored with the negated entry of the edge it lies
                            ' on, marking it as not yet a mesh node.
                            indexWork((indexBase + pointCount + indexWorkOffset - 1)) = (0 - prevEdge)
                            stepIndex = (stepIndex + 1)
L15:
                            If (stepIndex <= stepEnd) Then
                                GoTo L14
                            End If
                        End If
                        ' The real vertex follows any added points; on the last lap this is the
                        ' start vertex again, which closes the stored polygon.
                        pointCount = (pointCount + 1)
                        work((xOffset + pointCount + workOffset - 1)) = currRelX
                        work((yOffset + pointCount + workOffset - 1)) = currRelY
                        relX = currRelX
                        relY = currRelY
                        prevAngle = currAngle
                        prevEdge = cursor
                        indexWork((indexBase + pointCount + indexWorkOffset - 1)) = cursor
                    Loop While (cursor <> regionEdge(position))
                    xStart = ((xOffset + workOffset) - 1)
                    GoTo L17
L16:
                    Dim state2 As Int32
                    state2 = state2 Xor 201
                    ' The cases recompute block starts, call ComputeCentroidMoments for newWeight
                    ' and spread, and store newWeight scaled and shifted as the position's weight.
                    Select Case state2
                        Case 209
                            ' When either test that flagged the region no longer holds, Continue
                            ' While returns to the inner While, which then checks the position's
                            ' current weight again.
                            If Not ((scale * spread) > (weights(position) * ratioLimit)) Then
                                Continue While
                            End If
                            state2 = 28
                            GoTo L16
                        Case 210
                            ' firstHit and secondHit come either from FindSupportPair here or from
                            ' ClipPolygon at L18; negative hits are handled at L19.
                            FindSupportPair(clipTolerance, pointCount, work, xStart, work, yStart, regionAreas(position), newWeight, work, extraStart, indexWork, regionIndexStart, edgeValues, firstHit, secondHit)
                            state2 = 19
                            GoTo L16
                        Case 211
                            indexStart = ((indexOffset + indexWorkOffset) - 1)
                            state2 = 20
                            GoTo L16
                        Case 212
                            ' ClipPolygon needs three more blocks after the y block; if they do
                            ' not fit, ErrorCode becomes 7 and the routine exits.
                            If ((yOffset + (3 * pointCount)) <= workLimit) Then
                                GoTo L18
                            End If
                            state2 = 31
                            GoTo L16
                        Case 213
                            If Not (((scaleFactor * weights(position)) * regionAreas(position)) > areaLimit) Then
                                Continue While
                            End If
                            state2 = 22
                            GoTo L16
                        Case 214
                            ErrorCode = 7
                            state2 = 42
                            GoTo L16
                        Case 215
                            indexStart = ((indexOffset + indexWorkOffset) - 1)
                            state2 = 16
                            GoTo L16
                        Case 216
                            yStart = ((yOffset + workOffset) - 1)
                            state2 = 26
                            GoTo L16
                        Case 217
                            state2 = 40
                            GoTo L16
                        Case 218
                            If (firstHit >= 0) Then
                                GoTo L19
                            End If
                            state2 = 29
                            GoTo L16
                        Case 219
                            weights(position) = ((newWeight * scale) + shift)
                            state2 = Diagnostics2.al(216)
                            GoTo L16
                        Case 220
                            ComputeCentroidMoments(pointCount, work, xStart, work, yStart, centerX, centerY, regionAreas(position), useWeights, relaxation, target, totalCount, peakIndex, indexWork, indexStart, nodeList, nodeListOffset, boundsX, boundsXOffset, boundsY, boundsYOffset, coords, moment, newWeight, spread, work, extraStart)
                            state2 = 18
                            GoTo L16
                        Case 221
                            state2 = 23
                            GoTo L16
                        Case 222
                            extraStart = ((extraOffset + workOffset) - 1)
                            state2 = 21
                            GoTo L16
                        Case 223
                            xStart = ((xOffset + workOffset) - 1)
                            state2 = 41
                            GoTo L16
                        Case 224
                            yStart = ((yOffset + workOffset) - 1)
                            state2 = 30
                            GoTo L16
                        Case 225
                            extraStart = ((extraOffset + workOffset) - 1)
                            state2 = 43
                            GoTo L16
                        Case 226
                            regionIndexStart = ((indexBase + indexWorkOffset) - 1)
                            state2 = 27
                            GoTo L16
                        Case 227
                            Exit Sub
                    End Select
L17:
                    state2 = Diagnostics2.al(203)
                    GoTo L16
L18:
                    ' The clipping output goes right after the y block's last stored point.
                    clipStart = ((yOffset + pointCount + 1 + workOffset) - 1)
                    ClipPolygon(clipTolerance, pointCount, work, xStart, work, yStart, indexWork, regionIndexStart, edgeValues, firstHit, secondHit, work, clipStart)
                    If ((If(ErrorCode = 0, 0, 1)) <> 0) Then
                        GoTo L21
                    End If
L19:
                    ' Without a first hit no split line exists, so the routine stops with 222.
                    If (firstHit < 0) Then
                        ErrorCode = 222
                        Exit Sub
                    End If
                    firstNode = indexWork((indexBase + firstHit + indexWorkOffset - 1))
                    ' A negative entry means the hit is an added point. RelaxEdges gets its
                    ' absolute position and the edge it lies on and returns the node entry that
                    ' replaces firstNode.
                    If (firstNode < 0) Then
                        pointX = (work((xOffset + firstHit + workOffset - 1)) + centerX)
                        pointY = (work((yOffset + firstHit + workOffset - 1)) + centerY)
                        nodeArg = (0 - firstNode)
                        RelaxEdges(pointX, pointY, nodeArg, nodeCount, elementCount, nodeLimit, elementLimit, coords, links, edgeValues, firstNode)
                        If ((If(ErrorCode = 0, 0, 1)) <> 0) Then
                            GoTo L21
                        End If
                    End If
                    secondNode = indexWork((indexBase + secondHit + indexWorkOffset - 1))
                    If (secondNode < 0) Then
                        ' pointY holds the x value and pointX the y value; they are passed as
                        ' pointY, pointX, so RelaxEdges still gets x first.
                        pointY = (work((xOffset + secondHit + workOffset - 1)) + centerX)
                        pointX = (work((yOffset + secondHit + workOffset - 1)) + centerY)
                        nodeArg = (0 - secondNode)
                        RelaxEdges(pointY, pointX, nodeArg, nodeCount, elementCount, nodeLimit, elementLimit, coords, links, edgeValues, secondNode)
                        If ((If(ErrorCode = 0, 0, 1)) <> 0) Then
                            GoTo L21
                        End If
                    End If
                    ' UpdateLinks cuts the region between the two hit entries; any error ends the
                    ' whole routine at L21.
                    UpdateLinks(firstNode, secondNode, regionCount, elementCount, regionLimit, elementLimit, coords, regionIndex, regionEdge, links, edgeValues)
                    If ((If(ErrorCode = 0, 0, 1)) <> 0) Then
                        GoTo L21
                    End If
                    ' The shrunken region is re-read from its cycle in absolute coords for the
                    ' area below.
                    pointCount = 0
                    cursor = regionEdge(position)
                    Do
                        node = links(CInt(nodeRow), cursor)
                        work((xOffset + pointCount + workOffset - 1)) = coords(1, node)
                        work((yOffset + pointCount + workOffset - 1)) = coords(2, node)
                        pointCount = (pointCount + 1)
                        cursor = links(CInt(nextRow), cursor)
                    Loop While (cursor <> regionEdge(position))
                    polyX = ((xOffset + workOffset) - 1)
                    polyY = ((yOffset + workOffset) - 1)
                    ' Half of what TwiceSignedArea gives for the remaining polygon becomes this region's
                    ' area. The rest of the old area goes to index regionCount, as left by
                    ' UpdateLinks.
                    halfArea = (TwiceSignedArea(pointCount, work, polyX, work, polyY) * 0.5)
                    regionAreas(regionCount) = (regionAreas(position) - halfArea)
                    regionAreas(position) = halfArea
                    ' Negating twice puts the weight back below zero, so the inner loop tries this
                    ' position again, and the split-off region starts flagged with the same value.
                    weights(position) = -weights(position)
                    weights(regionCount) = weights(position)
                End While
                ' After the first region, the walk continues through the split-off regions from
                ' item upward until it passes regionCount.
                If (position = region) Then
                    position = item
                Else
                    position = (position + 1)
                End If
            End While
        End If
        region = (region + 1)
L20:
        If (region <= loopEnd5) Then
            GoTo L13
        End If
L21:
    End Sub

    ''' <summary>
    ''' Returns MinOf4 of the segment's start value, its change and a triangle value measured
    ''' against the edge's level.
    ''' </summary>
    Public Function ComputeIntegral(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef edgeIndex As Int32, ByRef startValue As Double, ByRef endValue As Double, ByRef coords As Double(,), ByRef links As Int32(,), ByRef values As Double()) As Double
        Dim result As Double
        Dim rowNext As Int32, nextEdge As Int32
        Dim level As Double, area As Double
        Dim rowNode As Int32 = 1
        GoTo L3
L0:
        Dim node, state2, state As Int32
        state = state Xor 214
        GoTo L2
L1:
        Dim dispatch As Int32
        dispatch = dispatch Xor 210
        Select Case dispatch
            Case -210
                GoTo L3
            Case -209
                Select Case state
                    Case 206
                        GoTo L4
                    Case 207
                        GoTo L5
                    Case 208
                        GoTo L6
                    Case 209
                        GoTo L7
                    Case 210
                        GoTo L8
                End Select
                dispatch = -4
                GoTo L1
            Case -208
                GoTo L0
        End Select
L2:
        dispatch = TriangulationIndexer.GetStateKey(134)
        GoTo L1
L3:
        state = Diagnostics2.al(216)
        dispatch = -30
        GoTo L1
L4:
        rowNext = 3
        state = Diagnostics2.al(213)
        GoTo L0
L5:
        ' A positive edgeIndex uses that entry and its stored value as the level; zero or negative
        ' uses entry -edgeIndex with Center as the level.
        If (edgeIndex <= 0) Then
            GoTo L9
        End If
        state = 6
        GoTo L0
L6:
        nextEdge = links(rowNext, edgeIndex)
        state = 7
        GoTo L0
L7:
        level = values(edgeIndex)
        state = 4
        GoTo L0
L8:
        GoTo L10
L9:
        ' For example, edgeIndex -7 reads the successor of entry 7 and takes Center as the level.
        nextEdge = links(rowNext, (0 - edgeIndex))
        level = Center
L10:
        ' The node after the edge gives the third point passed to VertexAngle together with the two end
        ' points.
        node = links(rowNode, nextEdge)
        GoTo L12
L11:
        state2 = state2 Xor 215
        Select Case state2
            Case -209
                ' The value from VertexAngle is taken over the segment's two end points and the
                ' node after the edge.
                area = VertexAngle(x1, y1, x2, y2, coords(1, node), coords(2, node))
                state2 = -25
                GoTo L11
            Case -208
                ' MinOf4 receives the start value, the change to the end value, the level minus the
                ' area, and the area.
                result = MinOf4(startValue, (endValue - startValue), (level - area), area)
                state2 = -26
                GoTo L11
            Case -207
                Return result
        End Select
L12:
        state2 = ArrayRoutines.ShiftTable(152)
        GoTo L11
    End Function
End Class
