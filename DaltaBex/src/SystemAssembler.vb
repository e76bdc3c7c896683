''' <summary>
''' Turns one analysis stage of the model into the pieces of a finite-element system: a local
''' numbering of the nodes and elements still present, equation numbers for the x and y degrees of
''' freedom, extra equation numbers for liner nodes, and a global force vector built from nodal,
''' surface, edge, excavation and sink loads. NumberStageNodes has to run first, because every later
''' routine reaches the equation arrays through ModelData.NodeNumbers(node).LocalName.
''' ApplyFixedConstraints writes 1/0 flags into dofX and dofY. NumberDegreesOfFreedom then replaces
''' the 1s with consecutive equation numbers, and BuildElementDofArrays numbers liner DOFs after an
''' offset into SolverState.Buffer, Weights and Offsets, which ApplyNodalLoads reads for liner
''' loads. The load routines only add into forces and never clear it. A restrained DOF keeps the
''' number 0, so any load share it gets is added into forces(0).
''' </summary>
Friend Module SystemAssembler

    ''' <summary>
    ''' Builds the local node and element numbering of the given stage, leaving out the elements of the selected regions
    ''' </summary>
    ''' <param name="stage">Analysis stage</param>
    ''' <param name="localNodeCount">Number of local nodes</param>
    ''' <param name="localElementCount">Number of local elements</param>
    Public Sub NumberStageNodes(ByRef stage As Integer, ByRef localNodeCount As Integer, ByRef localElementCount As Integer)

        Dim elementCount As Short
        Dim nodeCoords(,) As Double
        Dim elementNodes(,) As Short
        Dim nodesPerElement As Short
        Dim excludedElement() As Boolean
        Dim unusedNode() As Boolean
        Dim localNodeIndex() As Short
        Dim mode As Short
        Dim node, localNodes, localElems As Integer
        ' The global node and element counts come from rows 1 and 2 of column 1 of
        ' ModelData.ResultGrid1, while excludedElement is sized by SolverState.ElementCount.
        Dim nodeCount As Short = CShort(ModelData.ResultGrid1(1, 1))
        Dim i, j As Short
        Dim elem As Integer
        Dim regionCount, k As Short

        elementCount = CShort(ModelData.ResultGrid1(2, 1))
        nodeCoords = New Double(2, nodeCount) {}
        excludedElement = New Boolean(SolverState.ElementCount) {}
        unusedNode = New Boolean(nodeCount) {}
        localNodeIndex = New Short(nodeCount) {}
        mode = SolverState.Mode
        ' SolverState.Mode picks the element type by its node count: 1 has 3 nodes, 2 has 6, 3 has
        ' 4 and 4 has 8. Row j of elementNodes holds the j-th global node of each element. A mode
        ' outside 1 to 4 leaves elementNodes unallocated.
        Select Case mode
            Case 1
                nodesPerElement = 3
                elementNodes = New Short(3, elementCount) {}
            Case 2
                nodesPerElement = 6
                elementNodes = New Short(6, elementCount) {}
            Case 3
                nodesPerElement = 4
                elementNodes = New Short(4, elementCount) {}
            Case 4
                nodesPerElement = 8
                elementNodes = New Short(8, elementCount) {}
        End Select

        For i = 1 To nodeCount
            nodeCoords(1, i) = ModelData.Nodes(i).XCoordinate
            nodeCoords(2, i) = ModelData.Nodes(i).YCoordinate
        Next

        For i = 1 To elementCount
            For j = 1 To nodesPerElement
                elementNodes(j, i) = CShort(ModelData.Elements(i).Nodes(j))
            Next
        Next

        ' Slot 0 is never used, so UBound(excludedRegions) equals the number of excluded regions.
        ' With no excluded region it stays 0, the element loop below does no inner pass, and every
        ' element keeps its default False flag.
        Dim excludedRegions(0) As Short
        ' The loop runs over all stages but acts only on the requested one, so a stage beyond
        ' UBound(ModelData.Stages) excludes nothing.
        For i = 1 To CShort(UBound(ModelData.Stages, 1))
            If i = stage Then
                regionCount = 0
                For j = 1 To CShort(SolverState.NoRegions)
                    ' Region j is excluded when its entry for this stage equals either of two
                    ' resource strings. The index j is what is later compared with
                    ' Elements(i).RegionType.
                    If ModelData.Stages(i).Region(j) = ResourceStrings.GetString(19606) Or ModelData.Stages(i).Region(j) = ResourceStrings.GetString(19525) Then
                        regionCount = CShort(regionCount + 1)
                        ReDim Preserve excludedRegions(regionCount)
                        excludedRegions(regionCount) = j
                    End If
                Next
            End If
        Next

        ' An element is flagged when its RegionType matches any excluded region. A False written
        ' for an earlier non-matching region is overwritten by True on a match, and Exit For stops
        ' anything from resetting it.
        For i = 1 To CShort(SolverState.ElementCount)
            For k = 1 To CShort(UBound(excludedRegions, 1))
                If ModelData.Elements(i).RegionType = excludedRegions(k) Then
                    excludedElement(i) = True
                    Exit For
                End If
                excludedElement(i) = False
            Next
        Next

        ' Every node is marked unused, and then the nodes of kept elements are cleared. Nodes
        ' touched only by excluded elements, or by no element at all, therefore drop out of the
        ' local numbering.
        For i = 1 To nodeCount
            unusedNode(i) = True
        Next

        For elem = 1 To elementCount
            If Not excludedElement(elem) Then
                For j = 1 To nodesPerElement
                    node = elementNodes(j, elem)
                    unusedNode(node) = False
                Next
            End If
        Next

        ' The value -1 means the node has no local number. No kept element can reference such a
        ' node, because all of its nodes were just marked used.
        For i = 1 To nodeCount
            localNodeIndex(i) = -1
        Next

        localNodes = 0
        ' Used nodes get consecutive local numbers in ascending global order. For example, with
        ' nodes 1 to 5 and only 2 and 4 unused, nodes 1, 3 and 5 become 1, 2 and 3. NodeNumbers
        ' holds two maps: LocalName is indexed by the global number, and GlobalName by the local
        ' number. LocalName of dropped nodes is not written here.
        For node = 1 To nodeCount
            If Not unusedNode(node) Then
                localNodes = localNodes + 1
                localNodeIndex(node) = CShort(localNodes)
                ModelData.NodeNumbers(node).LocalName = localNodes
                ModelData.NodeNumbers(localNodes).GlobalName = node
            End If
        Next

        ' When no node is active, an identity map over NodeCount nodes is used instead.
        If localNodes <> 0 Then
            localNodeCount = localNodes
        Else
            ' This branch counts SolverState.NodeCount, not the ResultGrid1 node count used above.
            localNodeCount = SolverState.NodeCount
            For i = 1 To CShort(SolverState.NodeCount)
                ModelData.NodeNumbers(i).LocalName = i
                ModelData.NodeNumbers(i).GlobalName = i
            Next
        End If

        ' Kept elements are numbered consecutively in global order, with Name as the local number
        ' and GlobalName as the global one. ReDim Preserve grows LocalElements one slot per kept
        ' element, so after the loop its upper bound equals localElems. A new slot has Nodes =
        ' Nothing, which Initialize fills before the node slots are written.
        localElems = 0
        For elem = 1 To elementCount
            If Not excludedElement(elem) Then
                localElems = localElems + 1
                ReDim Preserve ModelData.LocalElements(localElems)
                If ModelData.LocalElements(localElems).Nodes Is Nothing Then
                    ModelData.LocalElements(localElems).Initialize()
                End If
                ModelData.LocalElements(localElems).Name = localElems
                ModelData.LocalElements(localElems).GlobalName = elem
                For j = 1 To nodesPerElement
                    ' Connectivity is translated to local node numbers through localNodeIndex. In
                    ' the example above, an element on global nodes 1, 3, 5 becomes 1, 2, 3.
                    ModelData.LocalElements(localElems).Nodes(j) = localNodeIndex(elementNodes(j, elem))
                Next
            End If
        Next

        If localElems <> 0 Then
            localElementCount = localElems
        Else
            ' When every element is excluded, all SolverState.ElementCount elements are kept with their
            ' global numbering. All eight node slots are copied whatever the mode.
            localElementCount = SolverState.ElementCount
            ReDim Preserve ModelData.LocalElements(localElementCount)
            For i = 1 To CShort(localElementCount)
                ModelData.LocalElements(i).GlobalName = i
                ModelData.LocalElements(i).Name = i
                If ModelData.LocalElements(i).Nodes Is Nothing Then
                    ModelData.LocalElements(i).Initialize()
                End If
                For j = 1 To 8
                    ModelData.LocalElements(i).Nodes(j) = ModelData.Elements(i).Nodes(j)
                Next
            Next
        End If

        nodeCoords = Nothing
        elementNodes = Nothing
    End Sub


    ''' <summary>
    ''' Frees all degrees of freedom and then restrains those of the nodes fixed in the given stage
    ''' </summary>
    ''' <param name="nodeCount">Number of nodes</param>
    ''' <param name="fixedCount">Number of fixed nodes</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    ''' <param name="stage">Analysis stage</param>
    Public Sub ApplyFixedConstraints(ByRef nodeCount As Integer, ByRef fixedCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef stage As Integer)

        Dim i As Integer
        Dim node As Integer

        ' Every DOF of the nodeCount nodes starts free, with flag 1. Only the fixed records below
        ' lower a flag to 0.
        For i = 1 To nodeCount
            dofX(i) = 1
            dofY(i) = 1
        Next

        ' A fixed record applies when StageStart <= stage <= StageEnd. Its DX and DY are compared
        ' separately with one resource string, so a node can be restrained in one direction only.
        ' The flag is addressed by the node's local number, so NumberStageNodes must already have
        ' run for this stage. Nothing sets a flag back to 1, so overlapping records simply keep
        ' the 0.
        For i = 1 To fixedCount
            If ModelData.FixedNodes(i).StageStart <= stage And ModelData.FixedNodes(i).StageEnd >= stage Then
                node = ModelData.FixedNodes(i).Name
                If ModelData.FixedNodes(i).DX = ResourceStrings.GetString(19805) Then
                    dofX(ModelData.NodeNumbers(node).LocalName) = 0
                End If
                If ModelData.FixedNodes(i).DY = ResourceStrings.GetString(19805) Then
                    dofY(ModelData.NodeNumbers(node).LocalName) = 0
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Numbers the free degrees of freedom and reduces the number of equations by the restrained ones
    ''' </summary>
    ''' <param name="nodeCount">Number of nodes</param>
    ''' <param name="equationCount">Number of equations</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    Public Sub NumberDegreesOfFreedom(ByRef nodeCount As Integer, ByRef equationCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer)

        Dim i As Integer
        Dim fixedDofs As Integer = 0

        ' Worked example with 3 nodes and node 2 restrained in x: node 1 gets x=1, y=2. Node 2
        ' gets x=0, which raises fixedDofs to 1, and y=4-1=3. Node 3 gets x=5-1=4, y=6-1=5. The
        ' result is five consecutive equations with no gaps.
        For i = 1 To nodeCount
            If dofX(i) <> 0 Then
                ' 2i-1 and 2i are the numbers the x and y DOFs would get with nothing restrained.
                ' Subtracting the restrained DOFs counted so far closes the gaps. Checking x
                ' before y for each node is what keeps this numbering consecutive.
                dofX(i) = 2 * i - 1 - fixedDofs
            Else
                fixedDofs = fixedDofs + 1
            End If
            If dofY(i) <> 0 Then
                dofY(i) = 2 * i - fixedDofs
            Else
                fixedDofs = fixedDofs + 1
            End If
        Next

        ' equationCount is lowered by the number of restrained DOFs; it is not recomputed from
        ' nodeCount. A restrained DOF keeps 0 in dofX or dofY.
        equationCount = equationCount - fixedDofs
    End Sub


    ''' <summary>
    ''' Builds the degrees of freedom of the liner nodes
    ''' </summary>
    ''' <param name="offset">Number of degrees of freedom before the liner nodes</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    Public Sub BuildElementDofArrays(ByRef offset As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer)

        Dim i, skipped As Short

        ' One slot per NodeLiners entry, with slot 0 unused. Each liner gets three DOF numbers:
        ' Buffer and Weights hold the first two, which ApplyNodalLoads uses as the x and y numbers
        ' of a liner node, and Offsets holds the third.
        SolverState.Buffer = New Integer(UBound(ModelData.NodeLiners, 1)) {}
        SolverState.Weights = New Integer(UBound(ModelData.NodeLiners, 1)) {}
        SolverState.Offsets = New Integer(UBound(ModelData.NodeLiners, 1)) {}
        skipped = 0

        ' Example with offset 10 and three liners, where only liner 2 sits on a mesh node whose
        ' dofX and dofY are 3 and 4. Liner 1 gets 11, 12, 13. Liner 2 gets 3, 4 and 6-2+10=14.
        ' Liner 3 gets 9-2-2+10=15, 16, 17.
        For i = 1 To CShort(UBound(ModelData.NodeLiners, 1))
            ' OrElse means NodeNumbers is never indexed with a liner node number beyond the mesh
            ' nodes. A mesh node whose LocalName is 0 is treated like a node outside the mesh, and
            ' its liner gets three numbers of its own.
            If ModelData.NodeLiners(i).GlobalNode > UBound(ModelData.Nodes, 1) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName = 0 Then
                SolverState.Buffer(i) = 3 * i - 2 - skipped + offset
                SolverState.Weights(i) = 3 * i - 1 - skipped + offset
                SolverState.Offsets(i) = 3 * i - skipped + offset
            Else
                ' The liner shares the mesh node's x and y equation numbers, including 0 when
                ' restrained. skipped grows by 2, so only the third DOF takes a new number and
                ' later liners stay consecutive.
                skipped = CShort(skipped + 2)
                SolverState.Buffer(i) = dofX(ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName)
                SolverState.Weights(i) = dofY(ModelData.NodeNumbers(ModelData.NodeLiners(i).GlobalNode).LocalName)
                SolverState.Offsets(i) = 3 * i - skipped + offset
            End If
        Next
    End Sub


    ''' <summary>
    ''' Adds the nodal loads active in the given stage
    ''' </summary>
    ''' <param name="loadCount">Number of nodal loads</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    ''' <param name="forces">Global forces</param>
    ''' <param name="stage">Analysis stage</param>
    Public Sub ApplyNodalLoads(ByRef loadCount As Short, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef forces() As Double, ByRef stage As Short)

        Dim i, node As Integer
        Dim j As Short

        For i = 1 To loadCount
            ' A load applies only while StageStart <= stage <= StageEnd; inactive loads are
            ' skipped without effect.
            If ModelData.Loads(i).StageStart <= stage And ModelData.Loads(i).StageEnd >= stage Then
                node = ModelData.Loads(i).Name
                ' Load node numbers beyond UBound(ModelData.Nodes) address liner nodes. Every
                ' NodeLiners entry with that GlobalNode receives the full load, through Buffer and
                ' Weights at the entry's LocalNode. BuildElementDofArrays must therefore have
                ' filled those arrays for the same offset and DOF maps.
                If node > UBound(ModelData.Nodes, 1) Then
                    For j = 1 To CShort(UBound(ModelData.NodeLiners, 1))
                        If ModelData.NodeLiners(j).GlobalNode = node Then
                            forces(SolverState.Buffer(ModelData.NodeLiners(j).LocalNode)) = forces(SolverState.Buffer(ModelData.NodeLiners(j).LocalNode)) + ModelData.Loads(i).XCoordinate
                            forces(SolverState.Weights(ModelData.NodeLiners(j).LocalNode)) = forces(SolverState.Weights(ModelData.NodeLiners(j).LocalNode)) + ModelData.Loads(i).YCoordinate
                        End If
                    Next
                Else
                    ' For a mesh node, the global number is mapped to its local number and then to
                    ' the x and y equation numbers set by NumberDegreesOfFreedom.
                    forces(dofX(ModelData.NodeNumbers(node).LocalName)) = forces(dofX(ModelData.NodeNumbers(node).LocalName)) + ModelData.Loads(i).XCoordinate
                    forces(dofY(ModelData.NodeNumbers(node).LocalName)) = forces(dofY(ModelData.NodeNumbers(node).LocalName)) + ModelData.Loads(i).YCoordinate
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Adds the nodal forces stored for the given load case and stage
    ''' </summary>
    Public Sub AssembleSurfaceLoads(ByRef loadCaseCount As Integer, ByRef stage As Integer, ByRef loadCase As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef forces() As Double)

        Dim i As Short
        Dim fx, fy As Double
        ' Each stage occupies 2*loadCaseCount columns and each load case two of them. For example,
        ' loadCaseCount=3, stage=2 and loadCase=2 give column = 2+6 = 8, so fx is read from column
        ' 9 and fy from column 10.
        Dim column As Short = CShort(2 * loadCase - 2 + 2 * loadCaseCount * (stage - 1))

        ' Every global node from 1 to SolverState.NodeCount contributes, reading row i+2, so the
        ' first two rows of MatrixA are not read here. The node number i is treated as global and
        ' mapped through LocalName.
        For i = 1 To CShort(SolverState.NodeCount)
            fx = ModelData.MatrixA(i + 2, 1 + column)
            fy = ModelData.MatrixA(i + 2, 2 + column)
            forces(dofX(ModelData.NodeNumbers(i).LocalName)) = forces(dofX(ModelData.NodeNumbers(i).LocalName)) + fx
            forces(dofY(ModelData.NodeNumbers(i).LocalName)) = forces(dofY(ModelData.NodeNumbers(i).LocalName)) + fy
        Next
    End Sub


    ''' <summary>
    ''' Adds the distributed edge loads active in the given stage
    ''' </summary>
    ''' <param name="loadCount">Number of distributed loads</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    ''' <param name="forces">Global forces</param>
    ''' <param name="stage">Analysis stage</param>
    Public Sub AssembleEdgeLoads(ByRef loadCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef forces() As Double, ByRef stage As Integer)

        Dim node1, node2, midNode As Integer
        Dim normalY, dot, oy, ox, length2, normalLength, length, factor, unitX, unitY As Double
        Dim otherNode As Integer
        Dim i, elem As Integer
        Dim k As Short
        Dim dx, dy As Double

        For i = 1 To loadCount
            If ModelData.DistributedLoads(i).StageStart <= stage And ModelData.DistributedLoads(i).StageEnd >= stage Then
                elem = ModelData.DistributedLoads(i).Name
                ' The load is applied only when the element's region state in this stage equals a
                ' particular resource string; otherwise it is skipped.
                If ModelData.Stages(stage).Region(ModelData.Elements(elem).RegionType) = ResourceStrings.GetString(19817) Then
                    Select Case SolverState.Mode
                        Case 1
                            ' node1 and node2 are positions within the element, from 1 to 3, not
                            ' node numbers. Because of the ElseIf, a node matching NODE1 is never
                            ' also taken as node2.
                            For k = 1 To 3
                                If ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE1 Then
                                    node1 = k
                                ElseIf ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE2 Then
                                    node2 = k
                                End If
                            Next
                            ' otherNode is a global node number of a vertex not on the loaded
                            ' edge; if several qualify, the last one wins. It is used only to
                            ' orient the edge normal.
                            For k = 1 To 3
                                If ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE1 AndAlso ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE2 Then
                                    otherNode = ModelData.Elements(elem).Nodes(k)
                                End If
                            Next
                            ' (dx, dy) is the edge vector from node1 to node2, and length is the
                            ' edge length.
                            dx = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length = Math.Sqrt(dx ^ 2 + dy ^ 2)
                            ox = ModelData.Nodes(otherNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            oy = ModelData.Nodes(otherNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length2 = length * length
                            dot = dx * ox + dy * oy
                            ' L²·o − (d·o)·d is the part of the vector to otherNode that is
                            ' perpendicular to the edge, scaled by L². It therefore points from
                            ' the edge toward the inside of the element. Example: node1 (0,0),
                            ' node2 (2,0), otherNode (1,1) give d=(2,0), o=(1,1), L²=4, dot=2,
                            ' normal (0,4) and unit vector (0,1).
                            Dim normalX As Double = length2 * ox - dot * dx
                            normalY = length2 * oy - dot * dy
                            normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
                            unitX = normalX / normalLength
                            unitY = normalY / normalLength
                            ' For a two-node edge, factor is half the edge length times the
                            ' material thickness.
                            factor = 0.5 * length * ModelData.Materials(ModelData.Elements(elem).MaterialType).Thickness
                            ' Linearly varying pressure from StartLoad p1 to EndLoad p2, shared
                            ' between the two end nodes. node1 gets L(2p1+p2)/6·t and node2 gets
                            ' L(p1+2p2)/6·t, both along the unit normal and scaled by
                            ' SolverState.Matrix(3, material). Example: L=2, p1=0, p2=6 gives
                            ' factor=t, so node1 gets 2t and node2 gets 4t, which sum to the
                            ' resultant 6t.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 2 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 2 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)

                        Case 2
                            For k = 1 To 6
                                If ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE1 Then
                                    node1 = k
                                ElseIf ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE2 Then
                                    node2 = k
                                End If
                            Next
                            ' The otherNode search runs over the corner nodes 1 to 3 only, so the
                            ' mid-side nodes, which lie on edges, are never picked.
                            For k = 1 To 3
                                If ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE1 AndAlso ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE2 Then
                                    otherNode = ModelData.Elements(elem).Nodes(k)
                                End If
                            Next
                            ' The mid-side node is chosen only when the edge runs in element
                            ' order: 1→2 gives 4, 2→3 gives 5, 3→1 gives 6.
                            If node1 = 1 And node2 = 2 Then
                                midNode = 4
                            End If
                            If node1 = 2 And node2 = 3 Then
                                midNode = 5
                            End If
                            If node1 = 3 And node2 = 1 Then
                                midNode = 6
                            End If
                            dx = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length = Math.Sqrt(dx ^ 2 + dy ^ 2)
                            ox = ModelData.Nodes(otherNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            oy = ModelData.Nodes(otherNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length2 = length * length
                            dot = dx * ox + dy * oy
                            Dim normalX As Double = length2 * ox - dot * dx
                            normalY = length2 * oy - dot * dy
                            normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
                            unitX = normalX / normalLength
                            unitY = normalY / normalLength
                            ' For a three-node edge, factor is the full edge length times
                            ' thickness.
                            factor = length * ModelData.Materials(ModelData.Elements(elem).MaterialType).Thickness
                            ' Shares for a three-node edge: node1 gets L·p1/6, node2 gets L·p2/6
                            ' and the mid-side node gets L(p1+p2)/3, each times t and
                            ' SolverState.Matrix(3, material). Under uniform p this is 1/6, 1/6
                            ' and 2/3 of L·p·t, which sums to the full resultant.
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + 1 / 6 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + 1 / 6 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + 1 / 6 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 6 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + 1 / 6 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 6 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) + 2 / 3 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) + 2 / 3 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)

                        Case 3
                            ' Four-node elements treat the edge like the triangle case, with two
                            ' end nodes and the same linear shares. otherNode comes from the four
                            ' corners.
                            For k = 1 To 4
                                If ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE1 Then
                                    node1 = k
                                ElseIf ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE2 Then
                                    node2 = k
                                End If
                            Next
                            For k = 1 To 4
                                If ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE1 AndAlso ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE2 Then
                                    otherNode = ModelData.Elements(elem).Nodes(k)
                                End If
                            Next
                            dx = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length = Math.Sqrt(dx ^ 2 + dy ^ 2)
                            ox = ModelData.Nodes(otherNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            oy = ModelData.Nodes(otherNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length2 = length * length
                            dot = dx * ox + dy * oy
                            Dim normalX As Double = length2 * ox - dot * dx
                            normalY = length2 * oy - dot * dy
                            normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
                            unitX = normalX / normalLength
                            unitY = normalY / normalLength
                            factor = 0.5 * length * ModelData.Materials(ModelData.Elements(elem).MaterialType).Thickness
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 2 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 2 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)

                        Case 4
                            ' The edge ends may sit at any of the eight node positions, but
                            ' otherNode comes from corners 1 to 4 only.
                            For k = 1 To 8
                                If ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE1 Then
                                    node1 = k
                                ElseIf ModelData.Elements(elem).Nodes(k) = ModelData.DistributedLoads(i).NODE2 Then
                                    node2 = k
                                End If
                            Next
                            For k = 1 To 4
                                If ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE1 AndAlso ModelData.Elements(elem).Nodes(k) <> ModelData.DistributedLoads(i).NODE2 Then
                                    otherNode = ModelData.Elements(elem).Nodes(k)
                                End If
                            Next
                            ' The mid-side node follows the ordered edge: 1→2 gives 5, 2→3 gives
                            ' 6, 3→4 gives 7, 4→1 gives 8.
                            If node1 = 1 And node2 = 2 Then
                                midNode = 5
                            End If
                            If node1 = 2 And node2 = 3 Then
                                midNode = 6
                            End If
                            If node1 = 3 And node2 = 4 Then
                                midNode = 7
                            End If
                            If node1 = 4 And node2 = 1 Then
                                midNode = 8
                            End If
                            dx = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            dy = ModelData.Nodes(ModelData.Elements(elem).Nodes(node2)).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length = Math.Sqrt(dx ^ 2 + dy ^ 2)
                            ox = ModelData.Nodes(otherNode).XCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).XCoordinate
                            oy = ModelData.Nodes(otherNode).YCoordinate - ModelData.Nodes(ModelData.Elements(elem).Nodes(node1)).YCoordinate
                            length2 = length * length
                            dot = dx * ox + dy * oy
                            Dim normalX As Double = length2 * ox - dot * dx
                            normalY = length2 * oy - dot * dy
                            normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
                            unitX = normalX / normalLength
                            unitY = normalY / normalLength
                            factor = length * ModelData.Materials(ModelData.Elements(elem).MaterialType).Thickness
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + 1 / 6 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node1)).LocalName)) + 1 / 6 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + 1 / 6 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 6 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(node2)).LocalName)) + 1 / 6 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 6 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) = forces(dofX(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) + 2 / 3 * factor * unitX * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitX * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                            forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) = forces(dofY(ModelData.NodeNumbers(ModelData.Elements(elem).Nodes(midNode)).LocalName)) + 2 / 3 * factor * unitY * ModelData.DistributedLoads(i).StartLoad * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType) + 1 / 3 * factor * unitY * (ModelData.DistributedLoads(i).EndLoad - ModelData.DistributedLoads(i).StartLoad) * SolverState.Matrix(3, ModelData.Elements(elem).MaterialType)
                    End Select
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Node loads due to the excavation of the elements in the given stage
    ''' </summary>
    ''' <param name="stage">Analysis stage</param>
    ''' <param name="gaussCount">Number of integration points</param>
    ''' <param name="analysisType">Analysis type</param>
    ''' <param name="dofX">X degrees of freedom</param>
    ''' <param name="dofY">Y degrees of freedom</param>
    ''' <param name="stresses">Element stresses</param>
    ''' <param name="forces">Global forces</param>
    Public Sub CollectExcavationLoads(ByRef stage As Integer, ByRef gaussCount As Integer, ByRef analysisType As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef stresses(,,) As Double, ByRef forces() As Double)

        Dim nodesPerElement As Short
        Dim coords(,) As Double
        Dim elementLoads() As Double
        Dim excavated(0) As DaltaBex.Strutture.ExcavatedLoads
        Dim count As Short
        Dim node, elem As Integer
        Dim k As Short

        ' coords holds one row per element node, and elementLoads holds two entries per node. This
        ' matches the dofCount that IntegrateElementResponse chooses for the same mode.
        Select Case SolverState.Mode
            Case 1
                nodesPerElement = 3
                coords = New Double(3, 2) {}
                elementLoads = New Double(6) {}
            Case 2
                nodesPerElement = 6
                coords = New Double(6, 2) {}
                elementLoads = New Double(12) {}
            Case 3
                nodesPerElement = 4
                coords = New Double(4, 2) {}
                elementLoads = New Double(8) {}
            Case 4
                nodesPerElement = 8
                coords = New Double(8, 2) {}
                elementLoads = New Double(16) {}
        End Select

        count = 0
        For elem = 1 To SolverState.ElementCount
            ' Only elements whose region state in this stage equals a particular resource string
            ' are processed here.
            If ModelData.Stages(stage).Region(ModelData.Elements(elem).RegionType) = ResourceStrings.GetString(20153) Then
                For k = 1 To nodesPerElement
                    coords(k, 1) = ModelData.Nodes(ModelData.Elements(elem).Nodes(k)).XCoordinate
                    coords(k, 2) = ModelData.Nodes(ModelData.Elements(elem).Nodes(k)).YCoordinate
                Next
                ' IntegrateElementResponse zeroes elementLoads before accumulating, so each
                ' element's values replace those of the previous one.
                IntegrateElementResponse(elem, gaussCount, analysisType, stresses, coords, ModelData.Materials(ModelData.Elements(elem).MaterialType).Density, elementLoads)
                ' Loads are first buffered per element node as (global node, x, y), taken from
                ' entries 2k-1 and 2k.
                For k = 1 To nodesPerElement
                    count = CShort(count + 1)
                    ReDim Preserve excavated(count)
                    excavated(count).Name = ModelData.Elements(elem).Nodes(k)
                    excavated(count).XCoordinate = elementLoads(2 * k - 1)
                    excavated(count).YCoordinate = elementLoads(2 * k)
                Next
            End If
        Next

        ' The buffered loads are added in a second pass. Slot 0 is never used, so with no matching
        ' element the loop does not run. A node shared by several processed elements receives
        ' every element's share.
        For k = 1 To CShort(UBound(excavated, 1))
            node = excavated(k).Name
            forces(dofX(ModelData.NodeNumbers(node).LocalName)) = forces(dofX(ModelData.NodeNumbers(node).LocalName)) + excavated(k).XCoordinate
            forces(dofY(ModelData.NodeNumbers(node).LocalName)) = forces(dofY(ModelData.NodeNumbers(node).LocalName)) + excavated(k).YCoordinate
        Next

        excavated = Nothing
    End Sub


    ''' <summary>
    ''' Integrates the stresses and the weight of an element into its nodal loads
    ''' </summary>
    ''' <param name="elem">Element number</param>
    ''' <param name="gaussCount">Number of integration points</param>
    ''' <param name="analysisType">Analysis type</param>
    ''' <param name="stresses">Element stresses</param>
    ''' <param name="coords">Node coordinates of the element</param>
    ''' <param name="density">Material density</param>
    ''' <param name="loads">Element nodal loads</param>
    Public Sub IntegrateElementResponse(ByRef elem As Integer, ByRef gaussCount As Integer, ByRef analysisType As Integer, ByRef stresses(,,) As Double, ByRef coords(,) As Double, ByRef density As Double, ByRef loads() As Double)

        Dim stressForces(,) As Double
        Dim stressLoads(), bodyLoads() As Double
        Dim nodeCount, radiusFactor As Short
        Dim detJ As Double
        Dim localDerivs(,), globalDerivs(,) As Double
        Dim shape() As Double
        Dim dofCount As Short
        Dim bMatrix(,), stressRow(,) As Double
        Dim k, gp, dimCount, stressCount As Short
        Dim jacobian(2, 2) As Double
        Dim inverseJacobian(2, 2) As Double
        Dim weight As Double
        ' Integration points and weights are indexed from 1 to gaussCount, with the two point
        ' coordinates in columns 1 and 2.
        Dim gaussPoints(gaussCount, 2) As Double
        Dim gaussWeights(gaussCount) As Double

        dimCount = 2
        ' dofCount is always twice nodeCount, with entries ordered x then y for each element node.
        Select Case SolverState.Mode
            Case 1
                localDerivs = New Double(2, 3) {}
                globalDerivs = New Double(2, 3) {}
                shape = New Double(3) {}
                nodeCount = 3
                dofCount = 6
            Case 2
                localDerivs = New Double(2, 6) {}
                globalDerivs = New Double(2, 6) {}
                shape = New Double(6) {}
                nodeCount = 6
                dofCount = 12
            Case 3
                localDerivs = New Double(2, 4) {}
                globalDerivs = New Double(2, 4) {}
                shape = New Double(4) {}
                nodeCount = 4
                dofCount = 8
            Case 4
                localDerivs = New Double(2, 8) {}
                globalDerivs = New Double(2, 8) {}
                shape = New Double(8) {}
                nodeCount = 8
                dofCount = 16
        End Select
        ' Four stress components are read per integration point as stresses(k, elem, gp).
        stressCount = 4

        stressForces = New Double(1, dofCount) {}
        stressLoads = New Double(dofCount) {}
        bodyLoads = New Double(dofCount) {}
        bMatrix = New Double(stressCount, dofCount) {}
        stressRow = New Double(1, stressCount) {}

        ' Triangles (modes 1 and 2) use one quadrature routine, and quadrilaterals (modes 3 and 4)
        ' use the other.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            FiniteElementMath.SetTriangleQuadrature(gaussPoints, gaussWeights, gaussCount)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussPoints, gaussWeights, gaussCount)
        End If

        ' loads is cleared for entries 1 to dofCount, so the caller's array needs at least
        ' dofCount+1 slots.
        For gp = 1 To dofCount
            loads(gp) = 0
            bodyLoads(gp) = 0
            stressForces(1, gp) = 0
            stressLoads(gp) = 0
        Next

        For gp = 1 To CShort(gaussCount)
            For k = 1 To stressCount
                stressRow(1, k) = stresses(k, elem, gp)
            Next

            Select Case SolverState.Mode
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(localDerivs, shape, gaussPoints, gp)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(localDerivs, shape, gaussPoints, gp)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(localDerivs, shape, gaussPoints, gp)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(localDerivs, shape, gaussPoints, gp)
            End Select

            ' The Jacobian is localDerivs (2×nodeCount) times coords (nodeCount×2). Its inverse
            ' and determinant detJ come next, and globalDerivs = J⁻¹·localDerivs gives the
            ' shape-function derivatives in x and y.
            FiniteElementMath.MultiplyMatrices(localDerivs, coords, jacobian, dimCount, nodeCount, dimCount)
            FiniteElementMath.InvertTwoByTwo(jacobian, inverseJacobian, detJ)
            FiniteElementMath.MultiplyMatrices(inverseJacobian, localDerivs, globalDerivs, dimCount, dimCount, nodeCount)
            ' bMatrix is cleared at every integration point before it is rebuilt from
            ' globalDerivs.
            FiniteElementMath.ZeroMatrixBlock(bMatrix, stressCount, dofCount)

            Select Case analysisType
                Case 1
                    FiniteElementMath.TransposeMatrix(bMatrix, globalDerivs, nodeCount)
                    radiusFactor = 1
                Case 2
                    FiniteElementMath.TransposeMatrix(bMatrix, globalDerivs, nodeCount)
                    radiusFactor = 1
                Case 3
                    ' radiusFactor is 1 in every case except analysisType 3 with AnalysisCode 1, where
                    ' AccumulateWeightedDot sets it.
                    If SolverState.AnalysisCode = 1 Then
                        FiniteElementMath.AccumulateWeightedDot(bMatrix, globalDerivs, shape, coords, radiusFactor, nodeCount)
                    Else
                        FiniteElementMath.TransposeMatrix(bMatrix, globalDerivs, nodeCount)
                        radiusFactor = 1
                    End If
            End Select

            ' The 1×4 stress row times the 4×dofCount bMatrix gives one nodal force entry per DOF
            ' at this point.
            FiniteElementMath.MultiplyMatrices(stressRow, bMatrix, stressForces, 1, stressCount, dofCount)

            ' Triangles take an extra factor 0.5 in the integration weight. Both branches multiply
            ' by detJ, the point weight and radiusFactor.
            If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
                weight = 0.5 * detJ * gaussWeights(gp) * radiusFactor
            Else
                weight = detJ * gaussWeights(gp) * radiusFactor
            End If

            For k = 1 To dofCount
                stressLoads(k) = stressLoads(k) + stressForces(1, k) * weight
            Next

            ' Body load goes only to the even entries, which are the y DOFs: entry 2n gets
            ' shape(n)·weight, so entry 4 uses shape(2). The x entries stay 0.
            For k = 2 To dofCount Step 2
                bodyLoads(k) = bodyLoads(k) + shape(CInt(k / 2)) * weight
            Next
        Next

        ' Density scales only the integrated shape functions. The stress part is added unscaled.
        For k = 1 To dofCount
            loads(k) = loads(k) + bodyLoads(k) * density + stressLoads(k)
        Next
    End Sub


    ''' <summary>
    ''' Adds the sink values active in the given stage
    ''' </summary>
    ''' <param name="sinkCount">Number of sinks</param>
    ''' <param name="dofMap">Degrees of freedom</param>
    ''' <param name="forces">Global forces</param>
    ''' <param name="stage">Analysis stage</param>
    Public Sub AddPrescribedValues(ByRef sinkCount As Integer, ByRef dofMap() As Integer, ByRef forces() As Double, ByRef stage As Integer)

        Dim i As Integer
        Dim node As Integer

        For i = 1 To sinkCount
            ' A sink value applies while StageStart <= stage <= StageEnd. Inactive values add
            ' nothing to forces.
            If ModelData.SinkLoads(i).StageStart <= stage And ModelData.SinkLoads(i).StageEnd >= stage Then
                node = ModelData.SinkLoads(i).Name
                ' Here a node has a single equation number in dofMap, found through its local
                ' number. Each active record adds its Val_Renamed, so repeated records for one
                ' node add up.
                forces(dofMap(ModelData.NodeNumbers(node).LocalName)) = forces(dofMap(ModelData.NodeNumbers(node).LocalName)) + ModelData.SinkLoads(i).Val_Renamed
            End If
        Next
    End Sub
End Module
