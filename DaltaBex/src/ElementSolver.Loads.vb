' Builds and updates the vectors of a staged two-dimensional solution. The routines clear a
' three-index array, scale a vector, add point loads, prescribed values, element forces read from
' ModelData.MatrixA and edge loads on element sides, and test two successive solution vectors for
' convergence. All indices start at 1. The assembly routines add into the caller's array instead
' of clearing it, so the caller prepares the vector before calling them. Node numbers reach a
' vector entry through ModelData.NodeNumbers(...).LocalName and then the dofX and dofY maps, and
' loads count only when the stage lies in their StageStart to StageEnd range.
Imports System.Math

Partial Module ElementSolver

    ''' <summary>
    ''' Sets values(i, j, k) to zero for each index from 1 up to its count. Entries at index 0 and
    ''' entries past the counts keep their contents. The counts are passed ByRef but are only read.
    ''' </summary>
    Public Sub ZeroTensorEntries(ByRef values As Double(,,), ByRef count1 As Integer, ByRef count2 As Integer, ByRef count3 As Integer)
        Dim k As Integer, j As Short, lastK As Integer
        Dim lastJ As Short
        For i As Integer = 1 To count1
            ' j is a Short, so a count2 above 32767 raises an OverflowException at this
            ' conversion.
            lastJ = CShort(count2)
            For j = 1 To lastJ
                lastK = count3
                For k = 1 To lastK

                    values(i, j, k) = 0

                Next k
            Next j

        Next i
    End Sub

    ''' <summary>
    ''' Writes source(i) * factor into target(i) for i from 1 to count. Passing one array as both
    ''' target and source scales it in place, because each entry is read once, just before it is
    ''' written. Example: source (2, 3) with factor 0.5 gives target (1, 1.5).
    ''' </summary>
    Public Sub ScaleVectorElements(ByRef target As Double(), ByRef source As Double(), ByRef count As Integer, ByRef factor As Double)
        For i As Integer = 1 To count

            target(i) = source(i) * factor

        Next i

    End Sub

    ''' <summary>
    ''' Builds a right-hand side in values for one stage. Prescribed values are copied into the x
    ''' and y entries of each prescribed node, then each point load active at stage adds its
    ''' components times factor. values is not cleared here, so entries that none of these degrees
    ''' of freedom touch keep what the caller put there.
    ''' </summary>
    Public Sub AccumulateNodalLoads(ByRef loadCount As Integer, ByRef prescribedCount As Integer, ByRef dofX As Integer(), ByRef dofY As Integer(), ByRef values As Double(), ByRef prescribed As Double(), ByRef factor As Double, ByRef stage As Integer)
        Dim i As Short, node As Short
        ' Counts are narrowed to Short, so a prescribedCount or loadCount above 32767 raises an
        ' OverflowException.
        Dim lastPrescribed As Short = CShort(prescribedCount)
        Dim lastLoad As Short

        ' Prescribed entries are written before the loads are added. A point load on the same
        ' degree of freedom therefore ends up added to the prescribed value. Prescribed values are
        ' not scaled by factor.
        For i = 1 To lastPrescribed
            ' The prescribed record's Name indexes dofX and dofY without going through
            ' ModelData.NodeNumbers, unlike the loads below. The copied value is read from
            ' prescribed at the same degree of freedom, so values and prescribed share one
            ' numbering.
            node = CShort(ModelData.PrescribedDisplacements(i).Name)
            values(dofX(node)) = prescribed(dofX(node))
            values(dofY(node)) = prescribed(dofY(node))
        Next i

        lastLoad = CShort(loadCount)
        For i = 1 To lastLoad
            ' A load is active when StageStart <= stage <= StageEnd, with both ends inclusive.
            ' With StageStart 2 and StageEnd 4, it counts in stages 2, 3 and 4 only.
            If ModelData.Loads(i).StageStart <= stage And ModelData.Loads(i).StageEnd >= stage Then

                node = CShort(ModelData.Loads(i).Name)

                ' A load of (3, -5) with factor 0.5 adds 1.5 to the node's x entry and -2.5 to its
                ' y entry, on top of anything already there.
                values(dofX(ModelData.NodeNumbers(node).LocalName)) = values(dofX(ModelData.NodeNumbers(node).LocalName)) + ModelData.Loads(i).XCoordinate * factor
                values(dofY(ModelData.NodeNumbers(node).LocalName)) = values(dofY(ModelData.NodeNumbers(node).LocalName)) + ModelData.Loads(i).YCoordinate * factor

            End If
        Next i

    End Sub

    ''' <summary>
    ''' Adds forces read from ModelData.MatrixA, times factor, into forces for each node from 1 to
    ''' SolverState.NodeCount. Each (row, column) pair owns two adjacent MatrixA columns, x then y,
    ''' numbered row by row with columns pairs per row. Node data start at MatrixA row 3, so row
    ''' layer + 2 belongs to node layer.
    ''' </summary>
    Public Sub AccumulateElementForces(ByRef columns As Integer, ByRef row As Integer, ByRef column As Integer, ByRef dofX As Integer(), ByRef dofY As Integer(), ByRef forces As Double(), ByRef factor As Double)
        Dim layer As Short, forceX As Double, forceY As Double, layerCount As Short
        ' The offset 2 * (column - 1) + 2 * columns * (row - 1) picks the column pair. With
        ' columns 3, row 2 and column 2, it is 2 + 6 = 8, so x comes from column 9 and y from
        ' column 10. Row 1, column 1 gives offset 0, which means columns 1 and 2. The result must
        ' fit in a Short.
        Dim offset As Short = CShort(2 * column - 2 + 2 * columns * (row - 1))

        layerCount = CShort(SolverState.NodeCount)
        For layer = 1 To layerCount
            forceX = NumericConverter.FromDouble(ModelData.MatrixA(layer + 2, 1 + offset))
            forceY = NumericConverter.FromDouble(ModelData.MatrixA(layer + 2, 2 + offset))
            ' Node layer of MatrixA is mapped through the layer-th entry of ModelData.NodeNumbers,
            ' so both must list nodes in the same order.
            forces(dofX(ModelData.NodeNumbers(layer).LocalName)) = forces(dofX(ModelData.NodeNumbers(layer).LocalName)) + forceX * factor
            forces(dofY(ModelData.NodeNumbers(layer).LocalName)) = forces(dofY(ModelData.NodeNumbers(layer).LocalName)) + forceY * factor
        Next layer

    End Sub

    ''' <summary>
    ''' Turns each active distributed edge load into nodal forces. It finds the loaded edge of the
    ''' element from NODE1 and NODE2 and computes the unit normal of that edge pointing toward a
    ''' corner off the edge. It then spreads a load that varies linearly from StartLoad at NODE1 to
    ''' EndLoad at NODE2 over the edge nodes. Each term is scaled by the edge length, the material
    ''' Thickness, factor and SolverState.Matrix(3, MaterialType) for the element's material.
    ''' </summary>
    Public Sub AssembleTriangleLoads(ByRef loadCount As Integer, ByRef dofX As Integer(), ByRef dofY As Integer(), ByRef forces As Double(), ByRef stage As Integer, ByRef factor As Double)
        Dim ny As Double, projection As Double, oy As Double, ox As Double, lengthSquared As Double, normalLength As Double
        Dim firstNode As Integer, secondNode As Integer, midNode As Integer, oppositeNode As Integer
        Dim edgeLength As Double, dy As Double, weight As Double, normalX As Double, normalY As Double
        Dim dx As Double, nx As Double
        Dim elementIndex As Integer
        Dim n As Short

        For loadIndex As Integer = 1 To loadCount
            If ModelData.DistributedLoads(loadIndex).StageStart <= stage And ModelData.DistributedLoads(loadIndex).StageEnd >= stage Then
                ' The load's Name is the index of the element it acts on.
                elementIndex = ModelData.DistributedLoads(loadIndex).Name

                ' Only elements whose region, looked up in this stage's Region table, matches
                ' resource string 20433 take the load. Loads on other elements are skipped without
                ' error.
                If ModelData.Stages(stage).Region(ModelData.Elements(elementIndex).RegionType) = ResourceStrings.GetString(20433) Then

                    ' Modes 1 and 3 give the edge two nodes, on elements with three and four node
                    ' positions. Modes 2 and 4 add a midside node, on elements with six and eight
                    ' positions, corners first. Any other Mode adds nothing.
                    Select Case SolverState.Mode
                        Case 1
                            ' firstNode and secondNode are positions in the element's node list,
                            ' not global node numbers. Because of the ElseIf, a position that
                            ' matches NODE1 is never also taken as NODE2.
                            For n = 1 To 3
                                If ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE1 Then
                                    firstNode = n
                                ElseIf ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE2 Then
                                    secondNode = n
                                End If
                            Next n

                            ' oppositeNode holds a global node number: the last corner that is
                            ' neither NODE1 nor NODE2. On a three-corner element, this is the
                            ' single corner off the loaded edge.
                            For n = 1 To 3
                                If ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE1 AndAlso ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE2 Then oppositeNode = ModelData.Elements(elementIndex).Nodes(n)
                            Next n

                            dx = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            edgeLength = Sqrt(dx ^ 2 + dy ^ 2)

                            ox = ModelData.Nodes(oppositeNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            oy = ModelData.Nodes(oppositeNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            lengthSquared = edgeLength * edgeLength
                            projection = dx * ox + dy * oy

                            ' The vector (nx, ny) = L² * o - (d·o) * d is the part of o at right
                            ' angles to the edge, scaled by L². The normal therefore points from
                            ' the edge toward the opposite corner. Example: for edge (0,0) to
                            ' (2,0) and opposite corner (1,1), d = (2,0), o = (1,1), L² = 4 and
                            ' d·o = 2. Then n = (0, 4), and the unit normal is (0, 1).
                            nx = lengthSquared * ox - projection * dx
                            ny = lengthSquared * oy - projection * dy

                            ' If the opposite corner lies on the edge's line, n is zero, and the
                            ' Double divisions below give NaN instead of raising an exception.
                            normalLength = Sqrt(nx * nx + ny * ny)

                            normalX = nx / normalLength
                            normalY = ny / normalLength

                            ' weight is half of L * t, which is each end node's share of a uniform
                            ' load on a two-node edge.
                            weight = 0.5 * edgeLength * ModelData.Materials(ModelData.Elements(elementIndex).MaterialType).Thickness

                            ' The first node gets weight * StartLoad plus one third of weight
                            ' times the rise EndLoad - StartLoad. Example: with L 2, t 1,
                            ' StartLoad 0 and EndLoad 6, weight is 1. NODE1 gets 2 and NODE2 gets
                            ' 4, which sum to L * t * (0 + 6) / 2 = 6.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            ' The second node takes two thirds of the rise, so the larger share
                            ' sits at the EndLoad end.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 2 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 2 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                        Case 2

                            ' The scan covers all six positions, but midNode below is set only
                            ' when NODE1 and NODE2 fall on corner positions.
                            For n = 1 To 6
                                If ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE1 Then
                                    firstNode = n
                                ElseIf ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE2 Then
                                    secondNode = n
                                End If
                            Next n

                            ' Only the three corners are searched for the opposite node, so a
                            ' midside node never sets the normal direction.
                            For n = 1 To 3
                                If ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE1 AndAlso ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE2 Then oppositeNode = ModelData.Elements(elementIndex).Nodes(n)
                            Next n

                            ' Corner pairs 1-2, 2-3 and 3-1 map to midside positions 4, 5 and 6.
                            ' NODE1 must precede NODE2 in that cyclic order for one of these lines
                            ' to match.
                            If firstNode = 1 And secondNode = 2 Then midNode = 4
                            If firstNode = 2 And secondNode = 3 Then midNode = 5
                            If firstNode = 3 And secondNode = 1 Then midNode = 6

                            dx = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            edgeLength = Sqrt(dx ^ 2 + dy ^ 2)

                            ox = ModelData.Nodes(oppositeNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            oy = ModelData.Nodes(oppositeNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            lengthSquared = edgeLength * edgeLength
                            projection = dx * ox + dy * oy

                            nx = lengthSquared * ox - projection * dx
                            ny = lengthSquared * oy - projection * dy

                            normalLength = Sqrt(nx * nx + ny * ny)

                            normalX = nx / normalLength
                            normalY = ny / normalLength

                            ' weight is the full L * t here, because the quadratic-edge shares
                            ' below are written as fractions of it.
                            weight = edgeLength * ModelData.Materials(ModelData.Elements(elementIndex).MaterialType).Thickness

                            ' A uniform StartLoad is split 1/6, 1/6 and 2/3 over the first corner,
                            ' the second corner and the midside node. The rise EndLoad - StartLoad
                            ' is split 0, 1/6 and 1/3, so the first corner gets no share of the
                            ' rise. Example: with L 2, t 1, StartLoad 0 and EndLoad 6, weight is 2
                            ' and the shares are 0, 2 and 4, which total 6.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + 1 / 6 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + 1 / 6 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + 1 / 6 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 6 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + 1 / 6 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 6 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            ' The midside node carries two thirds of the uniform part and one
                            ' third of the rise, the largest share of the three nodes.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) + 2 / 3 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) + 2 / 3 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                        Case 3
                            ' Four corner positions, using the same two-node edge shares as Mode
                            ' 1.
                            For n = 1 To 4
                                If ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE1 Then
                                    firstNode = n
                                ElseIf ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE2 Then
                                    secondNode = n
                                End If
                            Next n

                            ' Two corners lie off the edge, and the later one in position order is
                            ' kept. On a convex quadrilateral, both lie on the same side of the
                            ' edge, so the normal direction is the same either way.
                            For n = 1 To 4
                                If ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE1 AndAlso ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE2 Then oppositeNode = ModelData.Elements(elementIndex).Nodes(n)
                            Next n

                            dx = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            edgeLength = Sqrt(dx ^ 2 + dy ^ 2)

                            ox = ModelData.Nodes(oppositeNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            oy = ModelData.Nodes(oppositeNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            lengthSquared = edgeLength * edgeLength
                            projection = dx * ox + dy * oy

                            nx = lengthSquared * ox - projection * dx
                            ny = lengthSquared * oy - projection * dy

                            normalLength = Sqrt(nx * nx + ny * ny)

                            normalX = nx / normalLength
                            normalY = ny / normalLength

                            ' Half of L * t, as in Mode 1, because each end node takes weight *
                            ' StartLoad directly.
                            weight = 0.5 * edgeLength * ModelData.Materials(ModelData.Elements(elementIndex).MaterialType).Thickness

                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 2 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 2 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                        Case 4

                            ' Eight positions: corners 1 to 4, then midside nodes 5 to 8.
                            For n = 1 To 8
                                If ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE1 Then
                                    firstNode = n
                                ElseIf ModelData.Elements(elementIndex).Nodes(n) = ModelData.DistributedLoads(loadIndex).NODE2 Then
                                    secondNode = n
                                End If
                            Next n

                            For n = 1 To 4
                                If ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE1 AndAlso ModelData.Elements(elementIndex).Nodes(n) <> ModelData.DistributedLoads(loadIndex).NODE2 Then oppositeNode = ModelData.Elements(elementIndex).Nodes(n)
                            Next n

                            ' Corner pairs 1-2, 2-3, 3-4 and 4-1 map to midside positions 5, 6, 7
                            ' and 8. Pairs given in the reverse order match none of these lines.
                            If firstNode = 1 And secondNode = 2 Then midNode = 5
                            If firstNode = 2 And secondNode = 3 Then midNode = 6
                            If firstNode = 3 And secondNode = 4 Then midNode = 7
                            If firstNode = 4 And secondNode = 1 Then midNode = 8

                            dx = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(secondNode)).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            edgeLength = Sqrt(dx ^ 2 + dy ^ 2)

                            ox = ModelData.Nodes(oppositeNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).XCoordinate
                            oy = ModelData.Nodes(oppositeNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(firstNode)).YCoordinate

                            lengthSquared = edgeLength * edgeLength
                            projection = dx * ox + dy * oy

                            nx = lengthSquared * ox - projection * dx
                            ny = lengthSquared * oy - projection * dy

                            normalLength = Sqrt(nx * nx + ny * ny)

                            normalX = nx / normalLength
                            normalY = ny / normalLength

                            ' Full L * t again, for the quadratic shares below.
                            weight = edgeLength * ModelData.Materials(ModelData.Elements(elementIndex).MaterialType).Thickness

                            ' Same split as Mode 2: 1/6, 1/6 and 2/3 of the uniform part, and 0,
                            ' 1/6 and 1/3 of the rise, to first corner, second corner and midside
                            ' node.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + 1 / 6 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(firstNode)).LocalName)) + 1 / 6 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + 1 / 6 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 6 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(secondNode)).LocalName)) + 1 / 6 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 6 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) + 2 / 3 * weight * normalX * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalX * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elementIndex).Nodes(midNode)).LocalName)) + 2 / 3 * weight * normalY * ModelData.DistributedLoads(loadIndex).StartLoad * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType) + 1 / 3 * weight * normalY * (ModelData.DistributedLoads(loadIndex).EndLoad - ModelData.DistributedLoads(loadIndex).StartLoad) * factor * SolverState.Matrix(3, ModelData.Elements(elementIndex).MaterialType)

                    End Select

                End If
            End If
        Next loadIndex

    End Sub

    ''' <summary>
    ''' Sets converged to 1 when the Euclidean distance between current and previous over entries 1
    ''' to count is below tolerance, and to 0 otherwise. It also copies current into previous for
    ''' the next call. norm returns the sum of squared differences, not its square root.
    ''' </summary>
    Public Sub CheckConvergence(ByRef current As Double(), ByRef previous As Double(), ByRef count As Integer, ByRef tolerance As Double, ByRef converged As Integer, ByRef norm As Double)
        Dim i As Integer, lastIndex As Integer
        converged = 1

        norm = 0
        lastIndex = count
        For i = 1 To lastIndex

            norm = norm + Abs(current(i) - previous(i)) ^ 2
            ' previous is overwritten right after each difference is taken. A second call with the
            ' same current therefore yields norm 0 and reports convergence for any positive
            ' tolerance.
            previous(i) = current(i)

        Next i

        ' Example: current (1, 2) against previous (0, 0) gives norm 5 and a square root of about
        ' 2.236. Tolerance 3 then gives converged 1, and tolerance 2 gives 0. The test is strict,
        ' so a tolerance of 0 never converges. A count of 0 leaves norm 0, which converges for any
        ' positive tolerance.
        If Sqrt(norm) < tolerance Then converged = 1 Else converged = 0

    End Sub

End Module
