''' <summary>
''' Runs a staged response-spectrum modal analysis of a 2D finite-element model and writes
''' normalized mode shapes, eigenvalues and equivalent nodal forces into result grids. RunAnalysis
''' drives the work: for each selected stage it numbers the active nodes and equations, calls
''' AssembleStiffness to build a banded stiffness and per-equation lumped masses, mass-normalizes
''' the stiffness, extracts eigenvalues, and then recovers each mode shape by a shifted skyline
''' solve ending in SubstituteProfile. AssembleStiffness relies on ComputeBandwidth,
''' BuildElementStiffness with BuildTransformation, the two liner mass builders and the two band
''' accumulators. Each mode then flows through FindMaxAbsValue, ExtractElementDisplacements,
''' FillResultTable, ComputeStresses with SpectralAcceleration, and FillNodeTable.
''' SolverState.Table, filled during assembly, is read again by the extraction and output steps, so
''' every step must walk the active liners in the same order.
''' </summary>
Friend Module SpectrumSolver

    ''' <summary>
    ''' tolerance goes to the eigenvalue extraction and modeCount is the number of modes recovered
    ''' per stage. Because eigenValues(j) is read for j up to modeCount and that array has dofCount
    ''' + 1 entries, modeCount must not exceed the stage's equation count.
    ''' </summary>
    Public Sub RunAnalysis(ByRef massType As Short, ByRef tolerance As Double, ByRef modeCount As Short)
        Dim period As Double
        Dim elementCount As Integer
        Dim nodeCount As Integer
        Dim firstStage As Short
        Dim lastStage As Short
        Dim maxDisplacement As Double
        Dim i As Integer
        Dim j As Integer
        Dim columnCount As Integer
        Dim dofX() As Integer
        Dim dofY() As Integer
        Dim stiffness(,) As Double
        Dim mass(,) As Double
        Dim connectivity(,) As Integer
        Dim integrationPoints As Short
        Dim bandwidth As Integer
        Dim extraDof As Short
        Dim linerNode As Short
        Dim stage As Short
        Dim modalForces() As Double
        ' Read once. It is added to the first diagonal entry of every shifted system in the mode
        ' loop.
        Dim shift As Double = SolverState.PenaltyMass
        Dim scale() As Double
        Dim eigenValues() As Double
        Dim massDiagonal() As Double
        Dim work() As Double
        Dim profile() As Integer
        Dim status As Integer
        Dim blockWidth As Integer
        Dim columnHeight As Short
        Dim dofCount As Integer
        Dim bandPlusOne As Integer
        Dim displacements() As Double
        Dim linerRotations(,) As Double
        Dim linerTranslations(,) As Double
        Dim profileMatrix() As Double
        Dim profileCopy() As Double

        ' Connectivity rows hold two equation numbers per element node, so the row width is twice
        ' the node count: 3, 6, 4 and 8 nodes for modes 1 to 4. The integration point count is
        ' later passed to BuildElementMatrices and BuildElementStiffness.
        Select Case SolverState.Mode
            Case 1
                connectivity = New Integer(SolverState.ElementCount, 6) {}
                integrationPoints = 1
            Case 2
                connectivity = New Integer(SolverState.ElementCount, 12) {}
                integrationPoints = 3
            Case 3
                connectivity = New Integer(SolverState.ElementCount, 8) {}
                integrationPoints = 4
            Case 4
                connectivity = New Integer(SolverState.ElementCount, 16) {}
                integrationPoints = 4
        End Select

        ' These vectors are sized for every node of the model, not only the nodes active in a
        ' stage, because displacements and modal forces are indexed by model node number: 2n-1 for
        ' x and 2n for y.
        dofCount = 2 * SolverState.NodeCount
        displacements = New Double(dofCount) {}
        modalForces = New Double(dofCount) {}

        ' A spectrum name equal to resource string 20257 runs every stage. Otherwise a name made
        ' of resource 20268 followed by a stage number selects that single stage. If neither
        ' matches, firstStage and lastStage stay 0 and the stage loop runs once with stage 0.
        If SpectrumDefaults.SpectrumName = ResourceStrings.GetString(20257) Then
            firstStage = 1
            lastStage = CShort(UBound(ModelData.Stages))
        Else
            For i = 1 To UBound(ModelData.Stages)
                If SpectrumDefaults.SpectrumName = ResourceStrings.GetString(20268) & CStr(i) Then
                    firstStage = CShort(i)
                    lastStage = CShort(i)
                    Exit For
                End If
            Next i
        End If

        ' Segment data is built once, before any stage: through ElementShapeFunctions for modes 1
        ' and 2, and through BeamGeometry for modes 3 and 4.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If

        For stage = firstStage To lastStage

            ' Both vectors are reused across stages and are cleared at the start of each one over
            ' the full two-per-node range.
            FiniteElementMath.ZeroVector(displacements, 2 * SolverState.NodeCount)
            FiniteElementMath.ZeroVector(modalForces, 2 * SolverState.NodeCount)
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseLabel1TextChanged(ResourceStrings.GetString(18643) & CStr(stage))

            ' NodeNumbers is rebuilt for each stage. nodeCount and elementCount are used
            ' afterwards as this stage's counts, so NumberStageNodes must set them. Later lookups
            ' map a model node to its stage-local number through LocalName.
            ModelData.NodeNumbers = New DaltaBex.Strutture.NodeNum_Type(SolverState.NodeCount) {}
            SystemAssembler.NumberStageNodes(stage, nodeCount, elementCount)

            ' These arrays are indexed by stage-local node number. An entry of 0 means the
            ' direction has no equation, and every later consumer skips it or writes 0 for it.
            dofX = New Integer(nodeCount) {}
            dofY = New Integer(nodeCount) {}

            ' dofCount starts at two equations per active node and is passed to
            ' NumberDegreesOfFreedom after ApplyFixedConstraints has run. SolverState.Total
            ' records the value before the liner equations counted below are added, and
            ' BuildElementDofArrays receives that smaller total.
            dofCount = 2 * nodeCount
            SystemAssembler.ApplyFixedConstraints(nodeCount, SolverState.FixedNodeCount, dofX, dofY, stage)
            SystemAssembler.NumberDegreesOfFreedom(nodeCount, dofCount, dofX, dofY)
            SolverState.Total = dofCount
            SystemAssembler.BuildElementDofArrays(SolverState.Total, dofX, dofY)

            ' Each liner node is counted once, at the first liner element active in this stage
            ' that uses it. It adds 3 equations when its GlobalNode lies beyond ModelData.Nodes or
            ' has LocalName 0 this stage, and 1 otherwise. Example: one liner node on an active
            ' soil node plus one untied liner node give 1 + 3 = 4 extra equations.
            extraDof = 0
            For j = 1 To UBound(ModelData.NodeLiners)
                linerNode = CShort(ModelData.NodeLiners(j).LocalNode)
                For i = 1 To UBound(ModelData.LinerElements)
                    If ModelData.LinerElements(i).Stage <= stage Then
                        If linerNode = ModelData.LinerElements(i).LNodes(1) Or linerNode = ModelData.LinerElements(i).LNodes(2) Then
                            If ModelData.NodeLiners(j).GlobalNode > UBound(ModelData.Nodes) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(j).GlobalNode).LocalName = 0 Then
                                extraDof = CShort(extraDof + 3)
                            Else
                                extraDof = CShort(extraDof + 1)
                            End If
                            ' Exit For stops at the first matching liner element, so a node shared
                            ' by several liners is not counted twice.
                            Exit For
                        End If
                    End If
                Next i
            Next j

            ' From here dofCount is the full equation count including liner equations. Every
            ' per-equation array below is sized from it and used from index 1 to dofCount.
            dofCount = dofCount + extraDof

            ' Liner result arrays are indexed by the model's liner element number, not by the
            ' active index. Each element has 2 rotations and 4 translations.
            linerRotations = New Double(UBound(ModelData.LinerElements), 2) {}
            linerTranslations = New Double(UBound(ModelData.LinerElements), 4) {}
            scale = New Double(dofCount) {}
            eigenValues = New Double(dofCount) {}
            massDiagonal = New Double(dofCount) {}
            work = New Double(dofCount) {}
            profile = New Integer(dofCount) {}

            ' AssembleStiffness receives eigenValues as its lumped-mass argument. Until BandReduce
            ' runs, this array holds the lumped mass of each equation, not eigenvalues. The
            ' standard form below needs the lumped mass, whatever mass type the time integration uses.
            AssembleStiffness(integrationPoints, elementCount, dofCount, stiffness, mass, eigenValues, profile, connectivity, dofX, dofY, stage, 2, bandwidth)
            ' This runs after assembly on the banded stiffness with the stage's dofX and dofY
            ' maps, so anything it adds is included in the scaling and the eigenvalue steps.
            FemKernels.ApplyNodalLoads(SolverState.SpringCount, stiffness, dofX, dofY)

            ' AssembleStiffness turns column heights into running totals, so profile(dofCount) is
            ' the total number of stored skyline entries. Both arrays are used from index 1 to
            ' that count.
            profileMatrix = New Double(profile(dofCount)) {}
            profileCopy = New Double(profile(dofCount)) {}

            ' This keeps the physical lumped masses, because eigenValues is overwritten by the
            ' reduction and eigenvalue routines. ComputeStresses needs these masses later.
            For j = 1 To dofCount
                massDiagonal(j) = eigenValues(j)
            Next j

            ' scale(j) = 1/sqrt(m_j), so the next loop forms M^-1/2 K M^-1/2 and the diagonal-mass
            ' generalized problem becomes a standard one. Example: a lumped mass of 4 gives scale
            ' 0.5. A zero lumped mass gives an infinite scale.
            For j = 1 To dofCount
                scale(j) = 1 / Math.Sqrt(eigenValues(j))
            Next j

            ' The band stores the diagonal in column 1, and column i holds the coupling with
            ' equation j+i-1, which is the upper-band layout AccumulateMatrix writes. Near the end
            ' fewer columns exist: with dofCount 10 and bandwidth 3, row 7 scales 4 entries but
            ' row 9 scales only 2.
            For j = 1 To dofCount
                If j <= dofCount - bandwidth Then
                    blockWidth = bandwidth + 1
                Else
                    blockWidth = dofCount - j + 1
                End If
                For i = 1 To blockWidth
                    ' Each entry K(j, j+i-1) is multiplied by the scale of both its row and its
                    ' column, which keeps the scaled matrix symmetric.
                    stiffness(j, i) = stiffness(j, i) * scale(j) * scale(j + i - 1)
                Next i
            Next j

            ' The scaled band is copied into skyline form. Column j has height h = profile(j) -
            ' profile(j-1), and its entries run from row j-h+1 down to the diagonal, so the
            ' diagonal lands at position profile(j). Example: column 5 with height 3 reads
            ' stiffness(3,3), stiffness(4,2) and stiffness(5,1), which are K(3,5), K(4,5) and
            ' K(5,5). Column 1 is only its diagonal, at position 1.
            profileCopy(1) = stiffness(1, 1)
            blockWidth = 1
            For j = 2 To dofCount
                columnHeight = CShort(profile(j) - profile(j - 1))
                For i = 1 To columnHeight
                    blockWidth += 1
                    profileCopy(blockWidth) = stiffness(j + i - columnHeight, 1 - i + columnHeight)
                Next i
            Next j

            ' The progress bar spans three steps for the eigenvalue phase and is then reset to
            ' modeCount for mode recovery.
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1MaxChanged(3)
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseLabel1TextChanged(ResourceStrings.GetString(18656))
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1ValChanged(1)
            ' bandPlusOne is the number of stored band columns, diagonal included. The skyline
            ' copy was taken before this call, so the mode loop works from the scaled matrix as it
            ' stood before BandReduce.
            bandPlusOne = bandwidth + 1
            LinearAlgebraKernels.BandReduce(stiffness, eigenValues, work, dofCount, bandPlusOne)
            ' status is set to 1 before the call. If TridiagonalEigenvalues leaves it at 1, Exit
            ' For leaves the stage loop, so no modes are written for this stage or any later one.
            ' ConfigState.MAX_ITER is passed as the iteration cap.
            status = 1
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1ValChanged(2)
            LinearAlgebraKernels.TridiagonalEigenvalues(eigenValues, work, tolerance, status, dofCount, ConfigState.MAX_ITER)
            If status = 1 Then
                Exit For
            End If

            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1MaxChanged(modeCount)
            ' One mode is recovered per j from eigenValues(j). Its outputs land in grid columns
            ' chosen from j and stage.
            For j = 1 To modeCount
                DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1ValChanged(j)
                DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseLabel1TextChanged(ResourceStrings.GetString(18584) & CStr(j))

                ' profileMatrix is refilled from the unchanged profileCopy for every mode, so each
                ' shifted solve starts from the scaled stiffness whatever the previous mode's
                ' SparseColumnUpdate did to it.
                For i = 1 To profile(dofCount)
                    profileMatrix(i) = profileCopy(i)
                Next i
                ' Subtracts eigenvalue j from every diagonal entry, each found at position
                ' profile(i). This gives the shifted matrix, which is singular when the eigenvalue
                ' is exact.
                For i = 1 To UBound(profile)
                    profileMatrix(profile(i)) = profileMatrix(profile(i)) - eigenValues(j)
                Next i
                ' The shift goes on the first diagonal only. The right-hand side below is 0 except
                ' work(1), which is set to this shifted diagonal. When shift is large compared
                ' with the other terms, the first equation reads roughly x1 = 1, which fixes the
                ' scale of the solution.
                profileMatrix(1) = profileMatrix(1) + shift

                ' work was passed to BandReduce and TridiagonalEigenvalues, so it is cleared
                ' before it becomes the right-hand side.
                For i = 1 To dofCount
                    work(i) = 0
                Next i
                work(1) = profileMatrix(1)

                ' columnCount is the number of stored skyline entries, the same value as
                ' profile(dofCount).
                columnCount = UBound(profileMatrix)
                ' SparseColumnUpdate works on profileMatrix with the profile pointers.
                ' SubstituteProfile then runs forward and back passes on the same arrays and
                ' multiplies by scale, so work ends as a mode shape in unscaled coordinates.
                LinearAlgebraKernels.SparseColumnUpdate(profileMatrix, profile, dofCount, columnCount)
                SubstituteProfile(profileMatrix, work, profile, dofCount, columnCount, scale)
                ' maxDisplacement is the largest absolute entry over all equations, liner
                ' equations included. Every stored shape value is divided by it, so the largest
                ' becomes ±1.
                FindMaxAbsValue(work, maxDisplacement)
                ' This expands the solution back to model numbering: displacements(2n-1) and (2n)
                ' hold model node n, and directions without an equation get 0.
                ExtractElementDisplacements(displacements, linerRotations, linerTranslations, work, SolverState.NodeCount, dofX, dofY, stage)
                ' FillResultTable writes the raw eigenValues(j) in the eigenvalue row and divides
                ' nodal and liner values by maxDisplacement.
                FillResultTable(SolverState.NodeCount, dofX, dofY, displacements, linerRotations, linerTranslations, maxDisplacement, j, stage, eigenValues)
                ' T = 2π / sqrt(λ), because the eigenvalue of the mass-normalized system is the
                ' squared circular frequency. Example: λ = 100 gives ω = 10 and T ≈ 0.628.
                period = 6.2831854 / Math.Sqrt(eigenValues(j))
                ' This uses massDiagonal, the unscaled lumped masses saved before BandReduce, with
                ' the unscaled mode shape in displacements.
                ComputeStresses(massDiagonal, period, displacements, dofX, dofY, SolverState.NodeCount, modalForces)
                FillNodeTable(SolverState.NodeCount, dofX, dofY, modalForces, j, stage)
            Next j
        Next stage

    End Sub

    ''' <summary>
    ''' Solves with a factored skyline matrix in three steps: a forward pass, a backward pass, then
    ''' multiplication by scale. Entry (r, c) with r &lt; c sits in column c at pointers(c) - (c -
    ''' r), and it exists only if that position lies above pointers(c-1); otherwise it counts as
    ''' zero. The arrays are passed ByVal, but arrays are reference types, so rhs is changed in
    ''' place for the caller. lastRow comes from UBound(pointers), so pointers must have one entry
    ''' per equation.
    ''' </summary>
    Public Sub SubstituteProfile(ByVal matrix() As Double, ByVal rhs() As Double, ByVal pointers() As Integer, ByVal size As Integer, ByVal columnCount As Integer, ByVal scale() As Double)
        Dim row As Integer
        Dim position As Integer
        Dim offset As Integer
        Dim current As Integer
        Dim previous As Integer
        Dim factor As Double
        Dim col As Integer
        Dim lastRow As Integer = UBound(pointers)
        Dim count As Integer
        Dim pivot As Double
        Dim sum As Double
        Dim i As Integer

        ' Forward pass: for each column, every later row whose skyline reaches row col subtracts
        ' factor × rhs(col). The factor is the stored entry divided by the column's diagonal.
        For col = 1 To lastRow - 1
            pivot = matrix(pointers(col))
            offset = 0
            For row = col + 1 To lastRow
                offset += 1
                ' Example: with pointers(5) = 9 and pointers(4) = 6, col 3 gives offset 2 and
                ' position 7, which is above 6, so entry (3,5) is at 7. Col 2 gives position 6,
                ' which is not above 6, so that entry lies outside column 5 and is skipped.
                position = pointers(row) - offset
                If position - pointers(row - 1) <= 0 Then
                    Continue For
                End If
                factor = matrix(position) / pivot
                rhs(row) = rhs(row) - factor * rhs(col)
            Next row
        Next col

        ' Back substitution starts from the last equation, divided by its own diagonal.
        rhs(lastRow) = rhs(lastRow) / matrix(pointers(lastRow))
        For row = lastRow - 1 To 1 Step -1
            count = 0
            sum = 0
            For col = row + 1 To lastRow
                count += 1
                ' current locates entry (row, col) inside column col, using the same skyline test
                ' as the forward pass.
                current = pointers(row + count) - count
                previous = pointers(row + count - 1)
                If current - previous <= 0 Then
                    Continue For
                End If
                sum += matrix(current) * rhs(col)
            Next col
            ' Each unknown is found only after all later unknowns are known. The stored entries
            ' are used as they are, and only the diagonal divides.
            rhs(row) = (rhs(row) - sum) / matrix(pointers(row))
        Next row

        ' Undoes the mass scaling, x = M^-1/2 y. Index 0 is included: scale(0) is never set by
        ' RunAnalysis and stays 0, so a finite rhs(0) becomes 0, and a 0 equation number later
        ' reads a zero value.
        For i = 0 To UBound(rhs)
            rhs(i) = scale(i) * rhs(i)
        Next i

    End Sub

    ''' <summary>
    ''' Builds, for one stage, the skyline profile and the bandwidth from every active element's
    ''' equation list. It then assembles element stiffness into the band and masses either into a
    ''' banded mass or into lumpedMass. massType 1 uses AccumulateLoads for both; massType 2 sends
    ''' masses to lumpedMass and stiffness through AccumulateMatrix. Connectivity, bolt rows,
    ''' SolverState.Lookup and SolverState.Table are filled before the bands are allocated, because
    ''' the bandwidth comes from them. stiffness and mass are reallocated here, replacing the
    ''' caller's arrays.
    ''' </summary>
    Public Sub AssembleStiffness(ByRef integrationPoints As Short, ByRef elementCount As Integer, ByRef dofCount As Integer, ByRef stiffness(,) As Double, ByRef mass(,) As Double, ByRef lumpedMass() As Double, ByRef profile() As Integer, ByRef connectivity(,) As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef stage As Short, ByRef massType As Short, ByRef bandwidth As Integer)
        Dim elementDof As Short
        Dim elementNodes As Short
        Dim stiffnessMatrix(,) As Double
        Dim massMatrix(,) As Double
        Dim coords(,) As Double
        Dim stageMatrix(,) As Double
        Dim boltMatrix(,) As Double
        Dim boltConnectivity(,) As Integer
        Dim elementVector() As Double
        Dim node As Integer
        Dim col As Short
        Dim item As Integer
        Dim boltCount As Short
        Dim linerMatrix(,) As Double
        Dim rodMatrix(,) As Double
        Dim boltIndex As Short
        Dim geoCount As Short
        Dim linerCount As Short

        ' Cleared first. It is rebuilt below for the active liners and later read by
        ' ExtractElementDisplacements and FillResultTable.
        SolverState.Table = Nothing

        ' elementDof is twice elementNodes. Bolt arrays are twice elementDof, because a bolt row
        ' lists the equations of two plane elements.
        Select Case SolverState.Mode
            Case 1
                elementDof = 6
                elementNodes = 3
                coords = New Double(3, 2) {}
                stiffnessMatrix = New Double(6, 6) {}
                massMatrix = New Double(6, 6) {}
                stageMatrix = New Double(6, 6) {}
                boltMatrix = New Double(12, 12) {}
                elementVector = New Double(6) {}
            Case 2
                elementDof = 12
                elementNodes = 6
                coords = New Double(6, 2) {}
                stiffnessMatrix = New Double(12, 12) {}
                massMatrix = New Double(12, 12) {}
                stageMatrix = New Double(12, 12) {}
                boltMatrix = New Double(24, 24) {}
                elementVector = New Double(12) {}
            Case 3
                elementDof = 8
                elementNodes = 4
                coords = New Double(4, 2) {}
                stiffnessMatrix = New Double(8, 8) {}
                massMatrix = New Double(8, 8) {}
                stageMatrix = New Double(8, 8) {}
                boltMatrix = New Double(16, 16) {}
                elementVector = New Double(8) {}
            Case 4
                elementDof = 16
                elementNodes = 8
                coords = New Double(8, 2) {}
                stiffnessMatrix = New Double(16, 16) {}
                massMatrix = New Double(16, 16) {}
                stageMatrix = New Double(16, 16) {}
                boltMatrix = New Double(32, 32) {}
                elementVector = New Double(16) {}
        End Select

        ' profile starts as zero column heights. ComputeColumnHeights raises them element by
        ' element, and they become running totals near the end.
        For node = 1 To dofCount
            profile(node) = 0
        Next node

        bandwidth = 0
        ' Each element's connectivity row interleaves x and y equation numbers: columns 2n-1 and
        ' 2n belong to the element's n-th node, with 0 where the direction has no equation.
        For item = 1 To elementCount
            For node = 1 To elementNodes
                connectivity(item, 2 * node - 1) = dofX(ModelData.LocalElements(item).Nodes(node))
                connectivity(item, 2 * node) = dofY(ModelData.LocalElements(item).Nodes(node))
            Next node
            FemKernels.ComputeColumnHeights(profile, connectivity, elementDof, item)
            ' bandwidth keeps the widest equation spread of any element. Bolts and liners below
            ' can widen it further.
            If bandwidth < ComputeBandwidth(connectivity, item, elementDof) Then
                bandwidth = ComputeBandwidth(connectivity, item, elementDof)
            End If
        Next item

        ' Two passes run over the bolt list. The first counts bolts of the model type named by
        ' resource 18617 whose stage is this one or earlier, so the row array can be sized. The
        ' second fills the rows in the same order, and the assembly loop further down repeats that
        ' order through boltIndex.
        boltCount = 0
        For item = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(item).ModelType = ResourceStrings.GetString(18617) And ModelData.BoltElements(item).Stage <= stage Then
                boltCount += 1S
            End If
        Next item

        Select Case SolverState.Mode
            Case 1
                boltConnectivity = New Integer(boltCount, 12) {}
            Case 2
                boltConnectivity = New Integer(boltCount, 24) {}
            Case 3
                boltConnectivity = New Integer(boltCount, 16) {}
            Case 4
                boltConnectivity = New Integer(boltCount, 32) {}
        End Select

        boltCount = 0
        For item = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(item).ModelType = ResourceStrings.GetString(18617) And ModelData.BoltElements(item).Stage <= stage Then
                boltCount += 1S
                ' A bolt row joins the nodes of both plane elements, PlaneElement(1) first and
                ' then PlaneElement(2). Each node is mapped from model node to LocalName to
                ' equation number; here there are 3 nodes each, giving 12 columns.
                If SolverState.Mode = 1 Then
                    boltConnectivity(boltCount, 1) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 2) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 3) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 4) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 5) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 6) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 7) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 8) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 9) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 10) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 11) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 12) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    FemKernels.ComputeColumnHeights(profile, boltConnectivity, 12, boltCount)
                    If bandwidth < ComputeBandwidth(boltConnectivity, boltCount, 12) Then
                        bandwidth = ComputeBandwidth(boltConnectivity, boltCount, 12)
                    End If
                End If
                ' Six-node variant: 12 equation numbers from each plane element, 24 in all.
                If SolverState.Mode = 2 Then
                    boltConnectivity(boltCount, 1) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 2) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 3) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 4) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 5) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 6) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 7) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 8) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 9) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 10) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 11) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 12) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 13) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 14) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 15) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 16) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 17) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 18) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 19) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 20) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 21) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 22) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 23) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 24) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(6)).LocalName)
                    FemKernels.ComputeColumnHeights(profile, boltConnectivity, 24, boltCount)
                    If bandwidth < ComputeBandwidth(boltConnectivity, boltCount, 24) Then
                        bandwidth = ComputeBandwidth(boltConnectivity, boltCount, 24)
                    End If
                End If
                ' Four-node variant: 8 equation numbers from each plane element, 16 in all.
                If SolverState.Mode = 3 Then
                    boltConnectivity(boltCount, 1) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 2) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 3) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 4) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 5) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 6) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 7) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 8) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 9) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 10) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 11) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 12) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 13) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 14) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 15) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 16) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    FemKernels.ComputeColumnHeights(profile, boltConnectivity, 16, boltCount)
                    If bandwidth < ComputeBandwidth(boltConnectivity, boltCount, 16) Then
                        bandwidth = ComputeBandwidth(boltConnectivity, boltCount, 16)
                    End If
                End If
                ' Eight-node variant: 16 equation numbers from each plane element, 32 in all.
                If SolverState.Mode = 4 Then
                    boltConnectivity(boltCount, 1) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 2) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 3) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 4) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 5) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 6) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 7) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 8) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 9) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 10) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 11) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 12) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 13) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(7)).LocalName)
                    boltConnectivity(boltCount, 14) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(7)).LocalName)
                    boltConnectivity(boltCount, 15) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(8)).LocalName)
                    boltConnectivity(boltCount, 16) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(1)).Nodes(8)).LocalName)
                    boltConnectivity(boltCount, 17) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 18) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(1)).LocalName)
                    boltConnectivity(boltCount, 19) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 20) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(2)).LocalName)
                    boltConnectivity(boltCount, 21) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 22) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(3)).LocalName)
                    boltConnectivity(boltCount, 23) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 24) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(4)).LocalName)
                    boltConnectivity(boltCount, 25) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 26) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(5)).LocalName)
                    boltConnectivity(boltCount, 27) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 28) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(6)).LocalName)
                    boltConnectivity(boltCount, 29) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(7)).LocalName)
                    boltConnectivity(boltCount, 30) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(7)).LocalName)
                    boltConnectivity(boltCount, 31) = dofX(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(8)).LocalName)
                    boltConnectivity(boltCount, 32) = dofY(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(item).PlaneElement(2)).Nodes(8)).LocalName)
                    FemKernels.ComputeColumnHeights(profile, boltConnectivity, 32, boltCount)
                    If bandwidth < ComputeBandwidth(boltConnectivity, boltCount, 32) Then
                        bandwidth = ComputeBandwidth(boltConnectivity, boltCount, 32)
                    End If
                End If
            End If
        Next item

        ' Geosynthetic rows go into SolverState.Lookup with four equations per element, x and y of
        ' its two nodes. They use the same count-then-fill passes and update the profile through
        ' ComputeColumnHeights.
        geoCount = 0
        For item = 1 To UBound(ModelData.GeosyntheticElements)
            If ModelData.GeosyntheticElements(item).Stage <= stage Then
                geoCount += 1S
            End If
        Next item

        SolverState.Lookup = New Integer(geoCount, 4) {}

        geoCount = 0
        For item = 1 To UBound(ModelData.GeosyntheticElements)
            If ModelData.GeosyntheticElements(item).Stage <= stage Then
                geoCount += 1S
                For node = 1 To 2
                    ' The 0 test keeps directions without an equation as 0 in the row, so
                    ' ComputeColumnHeights and the accumulators skip them.
                    If dofX(ModelData.NodeNumbers(ModelData.GeosyntheticElements(item).Nodes(node)).LocalName) = 0 Then
                        SolverState.Lookup(geoCount, 2 * node - 1) = 0
                    Else
                        SolverState.Lookup(geoCount, 2 * node - 1) = dofX(ModelData.NodeNumbers(ModelData.GeosyntheticElements(item).Nodes(node)).LocalName)
                    End If
                    If dofY(ModelData.NodeNumbers(ModelData.GeosyntheticElements(item).Nodes(node)).LocalName) = 0 Then
                        SolverState.Lookup(geoCount, 2 * node) = 0
                    Else
                        SolverState.Lookup(geoCount, 2 * node) = dofY(ModelData.NodeNumbers(ModelData.GeosyntheticElements(item).Nodes(node)).LocalName)
                    End If
                Next node
                FemKernels.ComputeColumnHeights(profile, SolverState.Lookup, 4, geoCount)
            End If
        Next item

        ' Liner rows go into SolverState.Table: columns 1 to 3 for the first liner node and 4 to 6
        ' for the second, taken from SolverState.Buffer, Weights and Offsets indexed by liner
        ' node. ExtractElementDisplacements later reads columns 1, 2, 4 and 5 as translations and
        ' 3 and 6 as rotations.
        linerCount = 0
        For item = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(item).Stage <= stage Then
                linerCount += 1S
            End If
        Next item

        SolverState.Table = New Integer(linerCount, 6) {}

        linerCount = 0
        For item = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(item).Stage <= stage Then
                linerCount += 1S
                For node = 1 To 2
                    SolverState.Table(linerCount, 3 * node - 2) = SolverState.Buffer(ModelData.LinerElements(item).LNodes(node))
                    SolverState.Table(linerCount, 3 * node - 1) = SolverState.Weights(ModelData.LinerElements(item).LNodes(node))
                    SolverState.Table(linerCount, 3 * node) = SolverState.Offsets(ModelData.LinerElements(item).LNodes(node))
                Next node
                FemKernels.ComputeColumnHeights(profile, SolverState.Table, 6, linerCount)
                If bandwidth < ComputeBandwidth(SolverState.Table, linerCount, 6) Then
                    bandwidth = ComputeBandwidth(SolverState.Table, linerCount, 6)
                End If
            End If
        Next item

        ' Turns column heights into running totals, so profile(n) becomes the position of column
        ' n's diagonal and profile(dofCount) the total stored count. Example: heights 1, 2, 2
        ' become 1, 3, 5.
        For node = 2 To dofCount
            profile(node) = profile(node) + profile(node - 1)
        Next node

        ' Both bands have columns 1 to bandwidth+1. With AccumulateMatrix the diagonal is column
        ' 1; with AccumulateLoads it is column bandwidth+1. lumpedMass shares the 1-to-dofCount
        ' equation indexing.
        stiffness = New Double(dofCount, bandwidth + 1) {}
        mass = New Double(dofCount, bandwidth + 1) {}
        For node = 1 To dofCount
            lumpedMass(node) = 0
            For col = 1 To CShort(bandwidth + 1)
                stiffness(node, col) = 0
                mass(node, col) = 0
            Next col
        Next node

        ' LocalElements(item).GlobalName maps the stage element to its model element, whose nodes
        ' give the coordinates. BuildElementMatrices fills stiffnessMatrix, AssembleElements fills
        ' stageMatrix for this stage, and AddMatrixBlock is then given both before assembly.
        For item = 1 To elementCount
            DaltaBex.Solver.FrmAnalysisModalEventManager.RaiseProgressBar1ValChanged(1)
            For node = 1 To elementNodes
                coords(node, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(item).GlobalName).Nodes(node)).XCoordinate
                coords(node, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(item).GlobalName).Nodes(node)).YCoordinate
            Next node
            FiniteElementMath.BuildElementMatrices(SolverState.Mode, integrationPoints, ModelData.LocalElements(item).GlobalName, SolverState.Stare, coords, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(item).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(item).GlobalName).MaterialType), SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(item).GlobalName).MaterialType), stiffnessMatrix)
            ElementShapeFunctions.AssembleElements(ModelData.LocalElements(item).GlobalName, stageMatrix, stage)
            FemKernels.AddMatrixBlock(elementDof, stiffnessMatrix, stageMatrix)
            ' BuildElementStiffness fills massMatrix. RunAnalysis passes massType 2, which also
            ' makes that routine lump the element mass onto its diagonal.
            BuildElementStiffness(SolverState.Mode, integrationPoints, item, coords, SolverState.Matrix(4, ModelData.Elements(ModelData.LocalElements(item).GlobalName).MaterialType), massMatrix, massType)

            ' massType 1 assembles banded mass and stiffness in the lower-band layout. massType 2
            ' sends element masses to lumpedMass through AnalysisState.ApplySpringForces and
            ' stiffness in the upper-band layout. Any other value assembles neither for these
            ' elements.
            Select Case massType
                Case 1
                    AccumulateLoads(mass, massMatrix, connectivity, item)
                    AccumulateLoads(stiffness, stiffnessMatrix, connectivity, item)
                Case 2
                    AnalysisState.ApplySpringForces(lumpedMass, massMatrix, connectivity, item)
                    AccumulateMatrix(stiffness, stiffnessMatrix, connectivity, item)
            End Select
        Next item

        ' Liner masses use only the two liner node coordinates, in coords rows 1 and 2, plus the
        ' liner's beam material density and area. Type 1 uses the consistent beam matrix and type
        ' 2 the lumped one, both with SolverState.Table rows in active order.
        linerCount = 0
        For item = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(item).Stage <= stage Then
                linerCount += 1S
                massMatrix = New Double(6, 6) {}
                coords(1, 1) = ModelData.NodeLiners(ModelData.LinerElements(item).LNodes(1)).XCoordinate
                coords(1, 2) = ModelData.NodeLiners(ModelData.LinerElements(item).LNodes(1)).YCoordinate
                coords(2, 1) = ModelData.NodeLiners(ModelData.LinerElements(item).LNodes(2)).XCoordinate
                coords(2, 2) = ModelData.NodeLiners(ModelData.LinerElements(item).LNodes(2)).YCoordinate
                Select Case massType
                    Case 1
                        BuildTriangleMatrix(massMatrix, ModelData.BeamMaterials(ModelData.LinerElements(item).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(item).MaterialType).area, coords)
                        AccumulateLoads(mass, massMatrix, SolverState.Table, linerCount)
                    Case 2
                        BuildPlateMatrix(massMatrix, ModelData.BeamMaterials(ModelData.LinerElements(item).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(item).MaterialType).area, coords)
                        AnalysisState.ApplySpringForces(lumpedMass, massMatrix, SolverState.Table, linerCount)
                End Select
            End If
        Next item

        ' Bolt stiffness uses the same filter and order as the rows built above, so boltIndex
        ' matches the boltConnectivity row. Modes 1 and 3 use BuildTrussElement and modes 2 and 4
        ' use ComputeBeamGeometry, both into boltMatrix of size 2 × elementDof.
        boltIndex = 0
        For item = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(item).ModelType = ResourceStrings.GetString(18617) And ModelData.BoltElements(item).Stage <= stage Then
                boltIndex += 1S
                Select Case SolverState.Mode
                    Case 1
                        ElementShapeFunctions.BuildTrussElement(boltMatrix, item)
                        Select Case massType
                            Case 1
                                AccumulateLoads(stiffness, boltMatrix, boltConnectivity, boltIndex)
                            Case 2
                                AccumulateMatrix(stiffness, boltMatrix, boltConnectivity, boltIndex)
                        End Select
                    Case 2
                        BeamGeometry.ComputeBeamGeometry(boltMatrix, item)
                        Select Case massType
                            Case 1
                                AccumulateLoads(stiffness, boltMatrix, boltConnectivity, boltIndex)
                            Case 2
                                AccumulateMatrix(stiffness, boltMatrix, boltConnectivity, boltIndex)
                        End Select
                    Case 3
                        ElementShapeFunctions.BuildTrussElement(boltMatrix, item)
                        Select Case massType
                            Case 1
                                AccumulateLoads(stiffness, boltMatrix, boltConnectivity, boltIndex)
                            Case 2
                                AccumulateMatrix(stiffness, boltMatrix, boltConnectivity, boltIndex)
                        End Select
                    Case 4
                        BeamGeometry.ComputeBeamGeometry(boltMatrix, item)
                        Select Case massType
                            Case 1
                                AccumulateLoads(stiffness, boltMatrix, boltConnectivity, boltIndex)
                            Case 2
                                AccumulateMatrix(stiffness, boltMatrix, boltConnectivity, boltIndex)
                        End Select
                End Select
            End If
        Next item

        ' Each active geosynthetic gets a fresh 4×4 matrix from BuildRodElement, assembled through
        ' the matching SolverState.Lookup row.
        geoCount = 0
        For item = 1 To UBound(ModelData.GeosyntheticElements)
            If ModelData.GeosyntheticElements(item).Stage <= stage Then
                geoCount += 1S
                rodMatrix = New Double(4, 4) {}
                ElementShapeFunctions.BuildRodElement(rodMatrix, item)
                Select Case massType
                    Case 1
                        AccumulateLoads(stiffness, rodMatrix, SolverState.Lookup, geoCount)
                    Case 2
                        AccumulateMatrix(stiffness, rodMatrix, SolverState.Lookup, geoCount)
                End Select
            End If
        Next item

        ' Liner stiffness comes from BuildElementMatrix, 6×6 per element, and is assembled with
        ' SolverState.Table in the same active order as the liner masses.
        linerCount = 0
        For item = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(item).Stage <= stage Then
                linerCount += 1S
                linerMatrix = New Double(6, 6) {}
                ElementShapeFunctions.BuildElementMatrix(item, linerMatrix)
                Select Case massType
                    Case 1
                        AccumulateLoads(stiffness, linerMatrix, SolverState.Table, linerCount)
                    Case 2
                        AccumulateMatrix(stiffness, linerMatrix, SolverState.Table, linerCount)
                End Select
            End If
        Next item

    End Sub

    ''' <summary>
    ''' Returns the spread between the largest and the smallest positive equation number in one row;
    ''' zeros are ignored. Example: {0, 12, 5, 9} gives 12 - 5 = 7. A row of zeros gives 0.
    ''' </summary>
    Public Function ComputeBandwidth(ByRef connectivity(,) As Integer, ByRef row As Integer, ByRef count As Integer) As Integer
        Dim col As Integer
        Dim highest As Integer = 0
        Dim lowest As Integer

        For col = 1 To count
            If connectivity(row, col) > highest Then
                highest = connectivity(row, col)
            End If
        Next col

        lowest = highest
        For col = 1 To count
            If connectivity(row, col) < lowest And connectivity(row, col) > 0 Then
                lowest = connectivity(row, col)
            End If
        Next col

        ComputeBandwidth = highest - lowest
    End Function

    ''' <summary>
    ''' Builds an element mass matrix: the sum over integration points of density × NᵀN × Jacobian
    ''' determinant × weight, with shape functions chosen by elementType. With massType 2 it then
    ''' lumps the result onto the diagonal, rescaled so the diagonal in each direction sums to
    ''' density × element area.
    ''' </summary>
    Public Sub BuildElementStiffness(ByRef elementType As Integer, ByRef integrationPoints As Integer, ByRef element As Integer, ByRef coordinates(,) As Double, ByRef density As Single, ByRef elementMass(,) As Double, ByRef massType As Integer)
        Dim pointMatrix(,) As Double
        Dim factor As Double
        Dim jacobian(,) As Double = New Double(2, 2) {}
        Dim inverseJacobian(,) As Double = New Double(2, 2) {}
        Dim determinant As Double
        Dim point As Short
        Dim matrixSize As Short
        Dim nodes As Short
        Dim dimension As Short
        Dim dofPerNode As Short = 2
        Dim derivatives(,) As Double
        Dim derivativesCopy(,) As Double
        Dim shape() As Double
        Dim elementK(,) As Double
        Dim globalK(,) As Double
        Dim points(,) As Double
        Dim weights() As Double
        Dim dy1 As Double
        Dim dy2 As Double
        Dim dy3 As Double
        Dim area As Double
        Dim diagonalSum As Double
        Dim totalMass As Double
        Dim col As Integer

        ' elementType 1 to 4 are elements with 3, 6, 4 and 8 nodes, and matrixSize is two per
        ' node.
        Select Case elementType
            Case 1
                derivatives = New Double(2, 3) {}
                derivativesCopy = New Double(2, 3) {}
                shape = New Double(3) {}
                elementK = New Double(6, 6) {}
                globalK = New Double(12, 12) {}
                nodes = 3
                matrixSize = 6
            Case 2
                derivatives = New Double(2, 6) {}
                derivativesCopy = New Double(2, 6) {}
                shape = New Double(6) {}
                elementK = New Double(12, 12) {}
                globalK = New Double(24, 24) {}
                nodes = 6
                matrixSize = 12
            Case 3
                derivatives = New Double(2, 4) {}
                derivativesCopy = New Double(2, 4) {}
                shape = New Double(4) {}
                elementK = New Double(8, 8) {}
                globalK = New Double(16, 16) {}
                nodes = 4
                matrixSize = 8
            Case 4
                derivatives = New Double(2, 8) {}
                derivativesCopy = New Double(2, 8) {}
                shape = New Double(8) {}
                elementK = New Double(16, 16) {}
                globalK = New Double(32, 32) {}
                nodes = 8
                matrixSize = 16
        End Select

        pointMatrix = New Double(matrixSize, matrixSize) {}
        dimension = 2
        points = New Double(integrationPoints, 2) {}
        weights = New Double(integrationPoints) {}

        ' elementMass is cleared before integration, because contributions are added point by
        ' point.
        FiniteElementMath.ZeroMatrixBlock(elementMass, matrixSize, matrixSize)

        ' Types 1 and 2 take triangle quadrature; types 3 and 4 take the quadrilateral point data.
        If elementType = 1 Or elementType = 2 Then
            FiniteElementMath.SetTriangleQuadrature(points, weights, integrationPoints)
        Else
            FiniteElementMath2.FillIntegrationPointData(points, weights, integrationPoints)
        End If

        For point = 1 To CShort(integrationPoints)
            Select Case elementType
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(derivatives, shape, points, point)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(derivatives, shape, points, point)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(derivatives, shape, points, point)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(derivatives, shape, points, point)
            End Select

            ' The Jacobian is the 2 × nodes derivative matrix times the nodes × 2 coordinate
            ' matrix. Only its determinant is used here.
            FiniteElementMath.MultiplyMatrices(derivatives, coordinates, jacobian, dimension, nodes, dimension)
            FiniteElementMath.InvertTwoByTwo(jacobian, inverseJacobian, determinant)
            ' pointMatrix becomes NᵀN for this point and is overwritten at every point.
            BuildTransformation(pointMatrix, shape, matrixSize, dofPerNode)

            ' Triangles get an extra factor 0.5 and quadrilaterals do not. The weight and the
            ' density scale every entry.
            If elementType = 1 Or elementType = 2 Then
                factor = 0.5 * determinant * weights(point) * density
            Else
                factor = determinant * weights(point) * density
            End If

            FiniteElementMath.ScaleMatrix(pointMatrix, factor, matrixSize, matrixSize)
            FiniteElementMath.AddMatrices(elementMass, pointMatrix, matrixSize, matrixSize)
        Next point

        ' Lumping computes the area with the shoelace formula. Triangles use the first three
        ' nodes; quadrilateral types add triangles 1-2-3 and 1-3-4. Example: (0,0), (2,0), (0,1)
        ' give dy = -1, 1, 0 and area 0.5 × |0 + 2 + 0| = 1.
        If massType = 2 Then
            If elementType = 1 Or elementType = 2 Then
                dy1 = coordinates(2, 2) - coordinates(3, 2)
                dy2 = coordinates(3, 2) - coordinates(1, 2)
                dy3 = coordinates(1, 2) - coordinates(2, 2)
                area = 0.5 * Math.Abs(coordinates(1, 1) * dy1 + coordinates(2, 1) * dy2 + coordinates(3, 1) * dy3)
            End If
            If elementType = 3 Or elementType = 4 Then
                dy1 = coordinates(2, 2) - coordinates(3, 2)
                dy2 = coordinates(3, 2) - coordinates(1, 2)
                dy3 = coordinates(1, 2) - coordinates(2, 2)
                area = 0.5 * Math.Abs(coordinates(1, 1) * dy1 + coordinates(2, 1) * dy2 + coordinates(3, 1) * dy3)
                dy1 = coordinates(3, 2) - coordinates(4, 2)
                dy2 = coordinates(4, 2) - coordinates(1, 2)
                dy3 = coordinates(1, 2) - coordinates(3, 2)
                area += 0.5 * Math.Abs(coordinates(1, 1) * dy1 + coordinates(3, 1) * dy2 + coordinates(4, 1) * dy3)
            End If

            totalMass = density * area
            diagonalSum = 0
            ' Only odd rows (x directions) are summed. BuildTransformation gives the y diagonals
            ' the same values as the x diagonals, so after scaling each direction sums to
            ' totalMass. Example: x diagonals summing to 0.5 with totalMass 2 are each multiplied
            ' by 4.
            For point = 1 To CShort(UBound(elementMass)) Step 2
                diagonalSum += elementMass(point, point)
            Next point

            For point = 1 To CShort(UBound(elementMass))
                elementMass(point, point) = elementMass(point, point) * totalMass / diagonalSum
            Next point

            ' Off-diagonal terms are dropped only after the diagonal has been rescaled from the
            ' consistent values.
            For point = 1 To matrixSize
                For col = 1 To matrixSize
                    If point <> col Then
                        elementMass(point, col) = 0
                    End If
                Next col
            Next point
        End If

    End Sub

    ''' <summary>
    ''' Builds the size × size product of the size × dofPerNode shape matrix and its transpose.
    ''' Entries (2a-1, 2b-1) and (2a, 2b) equal shape(a) × shape(b), and all cross-direction entries
    ''' are 0. size must be a multiple of dofPerNode, since nodeCount is size / dofPerNode.
    ''' </summary>
    Public Sub BuildTransformation(ByRef result(,) As Double, ByRef shape() As Double, ByRef size As Integer, ByRef dofPerNode As Integer)
        Dim expandedT(,) As Double
        Dim col As Short
        Dim row As Short
        Dim nodeCount As Short
        Dim expanded(,) As Double = New Double(size, dofPerNode) {}

        expandedT = New Double(dofPerNode, size) {}
        nodeCount = CShort(size / dofPerNode)

        For row = 1 To CShort(size)
            For col = 1 To CShort(dofPerNode)
                expanded(row, col) = 0
            Next col
        Next row

        For row = 1 To CShort(dofPerNode)
            For col = 1 To CShort(size)
                expandedT(row, col) = 0
            Next col
        Next row

        ' Row (node - 1) × dofPerNode + d carries shape(node) in direction column d. Example with
        ' dofPerNode 2: node 3's y row is 6.
        For row = 1 To nodeCount
            For col = 1 To CShort(dofPerNode)
                expanded((row - 1) * dofPerNode + col, col) = shape(row)
                expandedT(col, (row - 1) * dofPerNode + col) = shape(row)
            Next col
        Next row

        FiniteElementMath.MultiplyMatrices(expanded, expandedT, result, size, dofPerNode, size)
    End Sub

    ''' <summary>
    ''' Adds an element matrix into a lower band. The diagonal is column halfBand+1, and column
    ''' halfBand+1-k holds the coupling with the equation k places before the row. Entries are added
    ''' only when both equation numbers are positive and the column equation is not after the row
    ''' equation. Example: halfBand 3, row equation 7 and column equation 5 give column 2; column
    ''' equation 9 gives 6 and is skipped.
    ''' </summary>
    Public Sub AccumulateLoads(ByRef target(,) As Double, ByRef element(,) As Double, ByRef connectivity(,) As Integer, ByRef row As Integer)
        Dim halfBand As Integer
        Dim col As Short
        Dim line As Short
        Dim column As Short
        Dim size As Short = CShort(UBound(element))

        ' halfBand comes from the target's second bound, bandwidth+1, so the caller's allocation
        ' fixes the layout.
        halfBand = UBound(target, 2) - 1
        For line = 1 To size
            If connectivity(row, line) > 0 Then
                For col = 1 To size
                    If connectivity(row, col) > 0 Then
                        column = CShort(connectivity(row, col) - connectivity(row, line) + halfBand + 1)
                        If column - halfBand - 1 <= 0 Then
                            target(connectivity(row, line), column) = target(connectivity(row, line), column) + element(line, col)
                        End If
                    End If
                Next col
            End If
        Next line
    End Sub

    ''' <summary>
    ''' Adds an element matrix into an upper band: the diagonal is column 1, and column k+1 holds
    ''' the coupling with equation row+k. Entries whose column equation comes before the row
    ''' equation are dropped, and zero equation numbers are skipped. Example: row 5 with column 7
    ''' gives column 3; column 4 gives 0 and is skipped. The element matrix bound must match the
    ''' connectivity row width.
    ''' </summary>
    Public Sub AccumulateMatrix(ByRef target(,) As Double, ByRef element(,) As Double, ByRef connectivity(,) As Integer, ByRef row As Integer)
        Dim column As Short
        Dim line As Short
        Dim col As Short
        Dim size As Short = CShort(UBound(element))

        For line = 1 To size
            If connectivity(row, line) <> 0 Then
                For col = 1 To size
                    If connectivity(row, col) <> 0 Then
                        column = CShort(connectivity(row, col) - connectivity(row, line) + 1)
                        If column >= 1 Then
                            target(connectivity(row, line), column) = target(connectivity(row, line), column) + element(line, col)
                        End If
                    End If
                Next col
            End If
        Next line
    End Sub

    ''' <summary>
    ''' Builds the 6×6 consistent mass of a two-node frame element in global axes, with equations x,
    ''' y and rotation per node. The axial coefficients 140/70 and transverse 156/54 are blended by
    ''' the direction cosine and sine. Rotational terms use length², and everything is multiplied by
    ''' density × area × length / 420. Coincident nodes give length 0 and undefined direction
    ''' cosines.
    ''' </summary>
    Public Sub BuildTriangleMatrix(ByRef m(,) As Double, ByRef density As Double, ByRef area As Double, ByRef coordinates(,) As Double)
        Dim y1 As Double
        Dim y2 As Double
        Dim length As Double
        Dim cosine As Double
        Dim sine As Double
        Dim x2 As Double
        Dim factor As Double
        Dim row As Short
        Dim col As Short
        Dim x1 As Double = coordinates(1, 1)

        y1 = coordinates(1, 2)
        x2 = coordinates(2, 1)
        y2 = coordinates(2, 2)
        length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        cosine = (x2 - x1) / length
        sine = (y2 - y1) / length

        m(1, 1) = 140 * cosine * cosine + 156 * sine * sine
        m(4, 4) = m(1, 1)
        m(2, 2) = 156 * cosine * cosine + 140 * sine * sine
        m(5, 5) = m(2, 2)
        m(3, 3) = 4 * length * length
        m(6, 6) = m(3, 3)
        m(1, 2) = -16 * cosine * sine
        m(4, 5) = m(1, 2)
        m(1, 5) = -m(1, 2)
        m(2, 4) = -m(1, 2)
        m(1, 3) = -22 * length * sine
        m(4, 6) = -m(1, 3)
        m(2, 3) = 22 * length * cosine
        m(5, 6) = -m(2, 3)
        m(1, 4) = 70 * cosine * cosine + 54 * sine * sine
        m(1, 6) = 13 * length * sine
        m(3, 4) = -m(1, 6)
        m(2, 5) = 54 * cosine * cosine + 70 * sine * sine
        m(2, 6) = -13 * length * cosine
        m(3, 5) = -m(2, 6)
        m(3, 6) = -3 * length * length

        factor = density * area * length / 420

        ' Only the upper triangle was set above. Each entry is scaled once and then mirrored, so
        ' lower entries are never scaled twice.
        For row = 1 To 6
            For col = row To 6
                m(row, col) = m(row, col) * factor
                m(col, row) = m(row, col)
            Next col
        Next row
    End Sub

    ''' <summary>
    ''' Builds a lumped frame mass: half of density × area × length at each node in x and y, plus
    ''' rotational inertia of length²/12 times that half. Example: density 2, area 0.5 and length 3
    ''' give factor 1.5, so translational entries are 1.5 and rotational entries 1.5 × 9/12 = 1.125.
    ''' </summary>
    Public Sub BuildPlateMatrix(ByRef m(,) As Double, ByRef density As Double, ByRef area As Double, ByRef coordinates(,) As Double)
        Dim y1 As Double
        Dim y2 As Double
        Dim length As Double
        Dim factor As Double
        Dim x2 As Double
        Dim row As Short
        Dim col As Short
        Dim x1 As Double = coordinates(1, 1)

        y1 = coordinates(1, 2)
        x2 = coordinates(2, 1)
        y2 = coordinates(2, 2)
        length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)

        For row = 1 To 6
            For col = 1 To 6
                m(row, col) = 0
            Next col
        Next row

        m(1, 1) = 1
        m(4, 4) = 1
        m(2, 2) = 1
        m(5, 5) = 1
        m(3, 3) = length * length / 12
        m(6, 6) = m(3, 3)

        factor = density * area * length / 2

        ' Only diagonal entries are non-zero, and each is scaled once, at row = col.
        For row = 1 To 6
            For col = 1 To 6
                m(row, col) = m(row, col) * factor
                m(col, row) = m(row, col)
            Next col
        Next row
    End Sub

    ''' <summary>
    ''' Scans indices 1 to UBound and skips index 0. An all-zero vector returns 0.
    ''' </summary>
    Public Sub FindMaxAbsValue(ByRef values() As Double, ByRef maximum As Double)
        Dim i As Integer

        maximum = 0
        For i = 1 To UBound(values)
            If maximum < Math.Abs(values(i)) Then
                maximum = Math.Abs(values(i))
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Maps the solution vector back to model numbering. For each liner active in the stage, its
    ''' SolverState.Table row, counted in active order as AssembleStiffness built it, gives the
    ''' equation numbers. Values are stored under the model liner index. A Table entry of 0 reads
    ''' solution(0), which SubstituteProfile's final scaling leaves at 0 for finite values.
    ''' </summary>
    Public Sub ExtractElementDisplacements(ByRef displacements() As Double, ByRef rotations(,) As Double, ByRef translations(,) As Double, ByRef solution() As Double, ByRef nodeCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef stage As Integer)
        Dim item As Short
        Dim lastItem As Short
        Dim node As Integer
        Dim activeIndex As Short

        ' The loop runs over every model node; NodeNumbers(node).LocalName gives the stage-local
        ' number that indexes dofX and dofY.
        For node = 1 To nodeCount
            If dofX(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                displacements(2 * node - 1) = solution(dofX(ModelData.NodeNumbers(node).LocalName))
            Else
                displacements(2 * node - 1) = 0
            End If
            If dofY(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                displacements(2 * node) = solution(dofY(ModelData.NodeNumbers(node).LocalName))
            Else
                displacements(2 * node) = 0
            End If
        Next node

        activeIndex = 0
        lastItem = CShort(UBound(ModelData.LinerElements))
        For item = 1 To lastItem
            If ModelData.LinerElements(item).Stage <= stage Then
                activeIndex += 1S
                ' translations takes Table columns 1, 2, 4 and 5, and rotations takes columns 3
                ' and 6, in that order.
                translations(item, 1) = solution(SolverState.Table(activeIndex, 1))
                translations(item, 2) = solution(SolverState.Table(activeIndex, 2))
                translations(item, 3) = solution(SolverState.Table(activeIndex, 4))
                translations(item, 4) = solution(SolverState.Table(activeIndex, 5))
                rotations(item, 1) = solution(SolverState.Table(activeIndex, 3))
                rotations(item, 2) = solution(SolverState.Table(activeIndex, 6))
            End If
        Next item
    End Sub

    ''' <summary>
    ''' Writes the normalized nodal shape to ResultGrid17 and the active liners' shape to
    ''' ResultGrid15. There is one row per node or liner, offset by 2, with the model number in
    ''' column 0. Each value is divided by maxValue, and liner components whose Table equation is 0
    ''' are written as 0 instead.
    ''' </summary>
    Public Sub FillResultTable(ByRef nodeCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef displacements() As Double, ByRef rotations(,) As Double, ByRef translations(,) As Double, ByRef maxValue As Double, ByRef mode As Integer, ByRef stage As Integer, ByRef eigenValues() As Double)
        Dim activeIndex As Integer
        Dim item As Integer
        Dim lastItem As Integer
        ' Each mode takes two columns and each stage takes 2 × ConfigState.NMODES columns. Mode 2
        ' of stage 3 with Sample 5 writes columns 23 and 24. Stages stay apart only while
        ' modeCount ≤ Sample. Rows 0 to 2 are not written here.
        Dim column As Short = CShort(2 * mode - 2 + 2 * ConfigState.NMODES * (stage - 1))

        For item = 1 To nodeCount
            ModelData.ResultGrid17(item + 2, 0) = item
            ModelData.ResultGrid17(item + 2, 1 + column) = displacements(2 * item - 1) / maxValue
            ModelData.ResultGrid17(item + 2, 2 + column) = displacements(2 * item) / maxValue
        Next item

        ' The row below the last node holds the label from resource 18918 and the mode's
        ' eigenvalue.
        ModelData.ResultGrid17(nodeCount + 3, 1 + column) = ResourceStrings.GetString(18918)
        ModelData.ResultGrid17(nodeCount + 3, 2 + column) = eigenValues(mode)

        ' Liner columns take six per mode. Example: with NMODES 5, mode 2 of stage 1 starts at
        ' column 6 and writes columns 7 to 12.
        column = CShort(6 * mode - 6 + 6 * ConfigState.NMODES * (stage - 1))

        activeIndex = 0
        lastItem = UBound(ModelData.LinerElements)
        For item = 1 To lastItem
            If ModelData.LinerElements(item).Stage <= stage Then
                activeIndex += 1
                ModelData.ResultGrid15(item + 2, 0) = item
                ' activeIndex must follow the same active order as AssembleStiffness to pick the
                ' matching Table row.
                If SolverState.Table(activeIndex, 1) = 0 Then
                    ModelData.ResultGrid15(item + 2, 1 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 1 + column) = translations(item, 1) / maxValue
                End If
                If SolverState.Table(activeIndex, 2) = 0 Then
                    ModelData.ResultGrid15(item + 2, 2 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 2 + column) = translations(item, 2) / maxValue
                End If
                If SolverState.Table(activeIndex, 3) = 0 Then
                    ModelData.ResultGrid15(item + 2, 3 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 3 + column) = rotations(item, 1) / maxValue
                End If
                If SolverState.Table(activeIndex, 4) = 0 Then
                    ModelData.ResultGrid15(item + 2, 4 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 4 + column) = translations(item, 3) / maxValue
                End If
                If SolverState.Table(activeIndex, 5) = 0 Then
                    ModelData.ResultGrid15(item + 2, 5 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 5 + column) = translations(item, 4) / maxValue
                End If
                If SolverState.Table(activeIndex, 6) = 0 Then
                    ModelData.ResultGrid15(item + 2, 6 + column) = 0
                Else
                    ModelData.ResultGrid15(item + 2, 6 + column) = rotations(item, 2) / maxValue
                End If
            End If
        Next item
    End Sub

    ''' <summary>
    ''' Turns one mode shape into equivalent forces. The generalized mass is M* = Σ m φ², the
    ''' participation factors are Γx = Σ m φx / M* and Γy likewise, and each direction of each node
    ''' gets F = Sa(T) × φ × sqrt(Γx² + Γy²) × m. Masses are looked up through the node's local
    ''' name. A 0 equation number reads mass(0), which is 0 because massDiagonal(0) is never set.
    ''' </summary>
    Public Sub ComputeStresses(ByRef mass() As Double, ByRef period As Double, ByRef shape() As Double, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef nodeCount As Integer, ByRef forces() As Double)
        Dim participationY As Double
        Dim moment As Double
        Dim modalFactor As Double
        Dim node As Short
        Dim participationX As Double
        Dim combined As Double
        Dim generalizedMass As Double = 0
        Dim sumX As Double
        Dim sumY As Double

        ' Nodes run over model numbers 1 to nodeCount, which RunAnalysis passes as
        ' SolverState.NodeCount.
        For node = 1 To CShort(nodeCount)
            generalizedMass += mass(dofX(ModelData.NodeNumbers(node).LocalName)) * shape(2 * node - 1) ^ 2 + mass(dofY(ModelData.NodeNumbers(node).LocalName)) * shape(2 * node) ^ 2
        Next node

        participationX = 0
        participationY = 0
        For node = 1 To CShort(nodeCount)
            participationX += mass(dofX(ModelData.NodeNumbers(node).LocalName)) * shape(2 * node - 1)
            participationY += mass(dofY(ModelData.NodeNumbers(node).LocalName)) * shape(2 * node)
        Next node

        ' Example: masses 2 and 3 with x shape values 1 and 0.5 and no y motion give M* = 2 + 0.75
        ' = 2.75 and Γx = 3.5 / 2.75 ≈ 1.27.
        participationX /= generalizedMass
        participationY /= generalizedMass

        moment = 0
        For node = 1 To CShort(nodeCount)
            moment = moment + mass(dofX(ModelData.NodeNumbers(node).LocalName)) * -ModelData.Nodes(node).XCoordinate * shape(2 * node - 1) + mass(dofY(ModelData.NodeNumbers(node).LocalName)) * -ModelData.Nodes(node).YCoordinate * shape(2 * node)
        Next node

        sumX = 0
        sumY = 0
        For node = 1 To CShort(nodeCount)
            ' The combined factor is the same for every node. Example: Γx 0.6 and Γy 0.8 give 1.0.
            combined = Math.Sqrt(participationX ^ 2 + participationY ^ 2)
            modalFactor = shape(2 * node - 1) * combined
            ' SpectralAcceleration is evaluated at the mode's period, and the forces are stored by
            ' model node at 2n-1 and 2n.
            forces(2 * node - 1) = SpectralAcceleration(period) * modalFactor * mass(dofX(ModelData.NodeNumbers(node).LocalName))
            sumX += forces(2 * node - 1)
            modalFactor = shape(2 * node) * combined
            forces(2 * node) = SpectralAcceleration(period) * modalFactor * mass(dofY(ModelData.NodeNumbers(node).LocalName))
            sumY += forces(2 * node)
        Next node
    End Sub

    ''' <summary>
    ''' Returns a piecewise elastic spectrum value for a period, with corner periods MaximumValue,
    ''' LowerBound and UpperBound. Only SpectrumType 0 or ENTC is accepted; any other type throws
    ''' NotImplementedException with resource 18835's message. The base level is Tolerance ×
    ''' MinimumValue, and the plateau is that times amplification × ScaleFactor.
    ''' </summary>
    Public Function SpectralAcceleration(ByRef period As Double) As Double
        Dim acceleration As Double
        Dim amplification As Double

        If SpectrumDefaults.SpectrumType <> 0 And SpectrumDefaults.SpectrumType <> DaltaBex.Strutture.ESpectrumType.ENTC Then
            Throw New NotImplementedException(ResourceStrings.GetString(18835))
        End If

        ' amplification = sqrt(10 / (5 + Offset)) with a floor of 0.55. Example: Offset 5 gives 1;
        ' Offset 30 gives about 0.534, which is raised to 0.55.
        amplification = Math.Sqrt(10 / (5 + SpectrumDefaults.Offset))
        If amplification < 0.55 Then
            amplification = 0.55
        End If

        ' Rising branch: linear from Tolerance × MinimumValue at T = 0 up to the plateau at T =
        ' MaximumValue.
        If period <= SpectrumDefaults.MaximumValue Then
            acceleration = SpectrumDefaults.Tolerance * SpectrumDefaults.MinimumValue * (1 + period / SpectrumDefaults.MaximumValue * (amplification * SpectrumDefaults.ScaleFactor - 1))
        End If
        If period > SpectrumDefaults.MaximumValue And period <= SpectrumDefaults.LowerBound Then
            acceleration = SpectrumDefaults.Tolerance * SpectrumDefaults.MinimumValue * amplification * SpectrumDefaults.ScaleFactor
        End If
        ' This branch decays as LowerBound / T. Example: Tolerance 1, MinimumValue 0.25,
        ' amplification 1, ScaleFactor 2.5, LowerBound 0.5 and T = 1 give 0.625 × 0.5 = 0.3125.
        If period > SpectrumDefaults.LowerBound And period <= SpectrumDefaults.UpperBound Then
            acceleration = SpectrumDefaults.Tolerance * SpectrumDefaults.MinimumValue * amplification * SpectrumDefaults.ScaleFactor * (SpectrumDefaults.LowerBound / period)
        End If
        ' Beyond UpperBound the value decays as LowerBound × UpperBound / T². With MaximumValue ≤
        ' LowerBound ≤ UpperBound every period meets exactly one branch; a period that meets none
        ' returns 0.
        If period > SpectrumDefaults.UpperBound Then
            acceleration = SpectrumDefaults.Tolerance * SpectrumDefaults.MinimumValue * amplification * SpectrumDefaults.ScaleFactor * (SpectrumDefaults.LowerBound * SpectrumDefaults.UpperBound / period ^ 2)
        End If

        Return acceleration
    End Function

    ''' <summary>
    ''' Writes the modal nodal forces to MatrixA with the same two-columns-per-mode layout and row
    ''' offset of 2 as the nodal shapes in ResultGrid17, so each force pair sits in the same columns
    ''' as its shape pair.
    ''' </summary>
    Public Sub FillNodeTable(ByRef nodeCount As Integer, ByRef dofX() As Integer, ByRef dofY() As Integer, ByRef forces() As Double, ByRef mode As Integer, ByRef stage As Integer)
        Dim node As Integer
        Dim column As Short = CShort(2 * mode - 2 + 2 * ConfigState.NMODES * (stage - 1))

        For node = 1 To nodeCount
            ModelData.MatrixA(node + 2, 0) = node
            ModelData.MatrixA(node + 2, 1 + column) = forces(2 * node - 1)
            ModelData.MatrixA(node + 2, 2 + column) = forces(2 * node)
        Next node
    End Sub

End Module
