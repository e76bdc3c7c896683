Option Explicit On
Imports System.Math

Module AnalysisState

    ''' <summary>
    ''' Read by RunTimeHistory as theta of the Wilson-theta Newmark step: each step is solved over
    ''' theta times the record's step size, and the acceleration is brought back by dividing by
    ''' theta, so 1 gives plain Newmark and zero cannot be used.
    ''' </summary>
    Public Tolerance As Double
    ''' <summary>
    ''' Stiffness-proportional coefficient of the global Rayleigh term that RunTimeHistory adds to
    ''' the assembled damping vector in every run, on top of the element damping.
    ''' </summary>
    Public TimeStep As Double
    ''' <summary>
    ''' Mass-proportional coefficient of the same global Rayleigh term; both are added entry by
    ''' entry over the whole skyline storage.
    ''' </summary>
    Public Damping As Double
    ''' <summary>
    ''' Step size of each record, indexed by earthquake number; RunTimeHistory uses it as DTIM, and
    ''' AccumulateSoilForces integrates the record with it.
    ''' </summary>
    Public NodalForces() As Double
    ''' <summary>
    ''' Sample count of each record, indexed by earthquake. A record of n samples is run over n - 1
    ''' steps, and RecordStageResults sizes each result grid with six columns per sample.
    ''' </summary>
    Public ElementStages() As Integer
    Public Pressure As Double
    ''' <summary>
    ''' Time limit of each record, compared with the current time in AccumulateSoilForces and
    ''' AccumulateDistributedLoads; once the time reaches it and the solver is not sealed, the
    ''' record is marked finished and the remaining steps run with zero load.
    ''' </summary>
    Public Thicknesses() As Single
    ''' <summary>
    ''' Sample arrays of the records, read as SoilLayers(earthquake), so list position 0 is not read
    ''' by these routines; sample stepIndex is used at step stepIndex.
    ''' </summary>
    Public SoilLayers As List(Of Single())
    ''' <summary>
    ''' Modulus ratio of each material at each curve breakpoint, multiplied by the material's GMax
    ''' in InterpolateStressStrain; column 0 holds the number of breakpoints, which the
    ''' interpolation uses as its segment count plus one.
    ''' </summary>
    Public CurveStress(,) As Double
    ''' <summary>
    ''' Damping of each material at the same breakpoints, in percent: InterpolateStressStrain
    ''' divides the interpolated value by 100 to get a damping ratio.
    ''' </summary>
    Public CurveStrain(,) As Double
    ''' <summary>
    ''' Strain abscissae of each material's curves, ascending from column 1 to the count in
    ''' CurveStress(material, 0); the interpolation searches them for the segment that holds the
    ''' element's scaled strain.
    ''' </summary>
    Public CurveBreakpoints(,) As Double


    ''' <summary>
    ''' Clears every module field so that no record, curve or coefficient from a previous analysis
    ''' reaches the next one. Arrays and the list become Nothing, so they must be filled again
    ''' before RunTimeHistory or InterpolateStressStrain read them.
    ''' </summary>
    Public Sub ResetState()

        Tolerance = 0
        TimeStep = 0
        Damping = 0
        NodalForces = Nothing
        ElementStages = Nothing
        Pressure = 0
        Thicknesses = Nothing
        SoilLayers = Nothing
        CurveStress = Nothing
        CurveStrain = Nothing
        CurveBreakpoints = Nothing

    End Sub


    ''' <summary>
    ''' Turns the stresses stored at the Gauss points into global nodal forces. For every element it
    ''' gathers the node coordinates, lets AssembleStiffness integrate the element's force vector,
    ''' and adds the x and y parts into loads at the equations given by xDof and yDof. loads is only
    ''' added to, so the caller must clear it first; elementLoads can be reused for every element
    ''' because AssembleStiffness clears it.
    ''' </summary>
    Public Sub ComputeElementLoads(ByRef analysisStep As Integer, ByRef gaussCount As Integer, ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stresses As Double(,,), ByRef loads As Double())

        Dim nodeName As Integer
        Dim nodeCount As Short
        Dim coords(,) As Double
        Dim elementLoads() As Double
        Dim element As Integer
        Dim node As Short

        ' The mode picks the element family: 1 three-node, 2 six-node, 3 four-node, 4 eight-node.
        ' Arrays are 1-based, so index 0 is allocated but not used; only modes 1 to 4 are handled.
        Select Case SolverState.Mode
            Case 1
                nodeCount = 3
                coords = New Double(3, 2) {}
                elementLoads = New Double(6) {}
            Case 2
                nodeCount = 6
                coords = New Double(6, 2) {}
                elementLoads = New Double(12) {}
            Case 3
                nodeCount = 4
                coords = New Double(4, 2) {}
                elementLoads = New Double(8) {}
            Case 4
                nodeCount = 8
                coords = New Double(8, 2) {}
                elementLoads = New Double(16) {}
        End Select

        ' Elements are taken from ModelData.Elements by position 1 to SolverState.ElementCount,
        ' and the element index of stresses must follow the same order.
        For element = 1 To SolverState.ElementCount

            For node = 1 To nodeCount
                ' Coordinates come through the element's global node numbers into ModelData.Nodes,
                ' so the element's node order sets the row order of coords and of the force
                ' vector.
                coords(node, 1) = ModelData.Nodes(ModelData.Elements(element).Nodes(node)).XCoordinate
                coords(node, 2) = ModelData.Nodes(ModelData.Elements(element).Nodes(node)).YCoordinate
            Next

            AssembleStiffness(element, gaussCount, stresses, coords, elementLoads)

            For node = 1 To nodeCount
                nodeName = ModelData.Nodes(ModelData.Elements(element).Nodes(node)).Name
                ' Element force entries are interleaved per node, x at 2 * node - 1 and y at 2 *
                ' node. The node name is mapped through NodeNumbers to its local number before
                ' xDof and yDof give the equation; a zero equation number collects the force in
                ' loads(0).
                loads(xDof(ModelData.NodeNumbers(nodeName).LocalName)) = loads(xDof(ModelData.NodeNumbers(nodeName).LocalName)) + elementLoads(2 * node - 1)
                loads(yDof(ModelData.NodeNumbers(nodeName).LocalName)) = loads(yDof(ModelData.NodeNumbers(nodeName).LocalName)) + elementLoads(2 * node)
            Next

        Next

    End Sub


    ''' <summary>
    ''' Integrates the element force vector, the transpose of B times the stored stress, over the
    ''' element. At each Gauss point it builds B from the shape-function derivatives and the
    ''' Jacobian, forms the row sigma^T B, scales it by the Jacobian determinant and the weight, and
    ''' sums the rows. The total is written to loads, which this routine clears first; four stress
    ''' components are read per point, so stresses must hold at least four.
    ''' </summary>
    Public Sub AssembleStiffness(ByRef element As Integer, ByRef gaussCount As Integer, ByRef stresses As Double(,,), ByRef coords As Double(,), ByRef loads As Double())

        Dim rowVector(,) As Double
        Dim elementForces() As Double
        Dim comp, point, dims, components As Short
        Dim nodeCount, scale As Short
        Dim jacobian(2, 2) As Double
        Dim inverse(2, 2) As Double
        Dim determinant As Double
        Dim factor As Double
        Dim derivatives(,), globalDerivatives(,) As Double
        Dim shape() As Double
        Dim dofCount As Short
        ' The point and weight arrays are sized from gaussCount, which must match the point count
        ' the quadrature routines fill and the third index range of stresses.
        Dim gaussPoints(gaussCount, 2) As Double
        Dim weights(gaussCount) As Double
        Dim bMatrix(,), stressRow(,) As Double

        dims = 2

        Select Case SolverState.Mode
            Case 1
                derivatives = New Double(2, 3) {}
                globalDerivatives = New Double(2, 3) {}
                shape = New Double(3) {}
                nodeCount = 3
                dofCount = 6
            Case 2
                derivatives = New Double(2, 6) {}
                globalDerivatives = New Double(2, 6) {}
                shape = New Double(6) {}
                nodeCount = 6
                dofCount = 12
            Case 3
                derivatives = New Double(2, 4) {}
                globalDerivatives = New Double(2, 4) {}
                shape = New Double(4) {}
                nodeCount = 4
                dofCount = 8
            Case 4
                derivatives = New Double(2, 8) {}
                globalDerivatives = New Double(2, 8) {}
                shape = New Double(8) {}
                nodeCount = 8
                dofCount = 16
        End Select

        ' Four components are used whatever the stress state, so stressRow and bMatrix always have
        ' four rows.
        components = 4

        rowVector = New Double(1, dofCount) {}
        elementForces = New Double(dofCount) {}
        bMatrix = New Double(components, dofCount) {}
        stressRow = New Double(1, components) {}

        ' Triangles (modes 1 and 2) use the triangle rule; quadrilaterals (modes 3 and 4) use the
        ' other integration-point table.
        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, gaussCount)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, gaussCount)
        End If

        ' Clears loads and both accumulators over the element's dofCount entries, because the same
        ' arrays come back for every element.
        For point = 1 To dofCount
            loads(point) = 0
            rowVector(1, point) = 0
            elementForces(point) = 0
        Next

        For point = 1 To gaussCount

            For comp = 1 To components
                ' stresses is indexed as component, element, point, so the stress state at one
                ' Gauss point is one row of four values.
                stressRow(1, comp) = stresses(comp, element, point)
            Next

            Select Case SolverState.Mode
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(derivatives, shape, gaussPoints, point)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(derivatives, shape, gaussPoints, point)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(derivatives, shape, gaussPoints, point)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(derivatives, shape, gaussPoints, point)
            End Select

            ' The Jacobian is dN/dxi (2 by nodeCount) times the node coordinates (nodeCount by 2).
            ' Its inverse and determinant follow, and the inverse times dN/dxi gives the x and y
            ' derivatives from which B is built.
            FiniteElementMath.MultiplyMatrices(derivatives, coords, jacobian, dims, nodeCount, dims)
            FiniteElementMath.InvertTwoByTwo(jacobian, inverse, determinant)
            FiniteElementMath.MultiplyMatrices(inverse, derivatives, globalDerivatives, dims, dims, nodeCount)
            FiniteElementMath.ZeroMatrixBlock(bMatrix, components, dofCount)
            FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
            ' No radius or thickness factor enters here: scale stays 1, unlike
            ' ComputeLayerResponse, which weights by radiusFactor and thickness.
            scale = 1
            FiniteElementMath.MultiplyMatrices(stressRow, bMatrix, rowVector, 1, components, dofCount)

            If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
                ' Triangles take an extra 0.5, the area of the reference triangle, in the weight;
                ' quadrilaterals use detJ * w directly. Example: det 4 and weight 1 give 2 for a
                ' triangle and 4 for a quadrilateral.
                factor = 0.5 * determinant * weights(point) * scale
            Else
                factor = determinant * weights(point) * scale
            End If

            For comp = 1 To dofCount
                elementForces(comp) = elementForces(comp) + rowVector(1, comp) * factor
            Next

        Next

        ' The element sum is added into loads, which was cleared at the start, so loads ends up
        ' holding only this element's forces.
        For comp = 1 To dofCount
            loads(comp) = loads(comp) + elementForces(comp)
        Next

    End Sub


    ''' <summary>
    ''' Copies chosen entries of source into target: for each spring with a nonzero x or y value,
    ''' and for each fixed node whose DX or DY equals resource string 18598, the value at the node's
    ''' equation is copied. Entries of all other equations keep whatever target already held.
    ''' </summary>
    Public Sub ApplyBoundaryNodes(ByRef springCount As Short, ByRef fixedCount As Integer, ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef source As Double(), ByRef target As Double())

        Dim node As Short
        Dim nodeName As Integer

        For node = 1 To springCount
            nodeName = ModelData.Springs(node).Name
            ' Springs and fixed nodes are looked up by node name through NodeNumbers, so the
            ' numbering of the current stage must already exist.
            If ModelData.Springs(node).XCoordinate <> 0 Then
                target(xDof(ModelData.NodeNumbers(nodeName).LocalName)) = source(xDof(ModelData.NodeNumbers(nodeName).LocalName))
            End If
            If ModelData.Springs(node).YCoordinate <> 0 Then
                target(yDof(ModelData.NodeNumbers(nodeName).LocalName)) = source(yDof(ModelData.NodeNumbers(nodeName).LocalName))
            End If
        Next

        For node = 1 To fixedCount
            nodeName = ModelData.FixedNodes(node).Name
            If ModelData.FixedNodes(node).DX = ResourceStrings.GetString(18598) Then
                target(xDof(ModelData.NodeNumbers(nodeName).LocalName)) = source(xDof(ModelData.NodeNumbers(nodeName).LocalName))
            End If
            If ModelData.FixedNodes(node).DY = ResourceStrings.GetString(18598) Then
                target(yDof(ModelData.NodeNumbers(nodeName).LocalName)) = source(yDof(ModelData.NodeNumbers(nodeName).LocalName))
            End If
        Next

    End Sub


    ''' <summary>
    ''' Assembles the global stiffness and mass in band storage for one stage: plane elements first,
    ''' then the liners, bolts and geosynthetics active at the stage. The first pass fills the
    ''' steering tables and finds the bandwidth; the second builds each element matrix and scatters
    ''' it. With massType 1, mass and stiffness both go through AccumulateLoads; with massType 2 the
    ''' mass is lumped into the diagonal vector lumpedMass and the stiffness goes through
    ''' AccumulateMatrix. ComputeFrequency calls it with massType 2.
    ''' </summary>
    Public Sub RunAnalysis(ByRef gaussCount As Integer, ByRef elementCount As Integer, ByRef equationCount As Integer, ByRef stiffness As Double(,), ByRef mass As Double(,), ByRef lumpedMass As Double(), ByRef columnHeights As Integer(), ByRef steering As Integer(,), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer, ByRef massType As Integer, ByRef bandwidth As Integer, ByRef youngModuli As Double())

        Dim idx As Integer
        Dim col As Short
        Dim elem As Integer
        Dim elementDofs, elementNodes As Short
        Dim stiffnessMatrix(,), massMatrix(,), coords(,), stageMatrix(,), boltMatrix(,) As Double
        Dim boltCount As Short
        Dim boltSteering(,) As Integer
        Dim linerMatrix(,), geoMatrix(,) As Double
        Dim boltIndex, geoCount, linerCount As Short

        ' Table is dropped first because the liner pass below allocates it again for this stage's
        ' active liners.
        SolverState.Table = Nothing

        Select Case SolverState.Mode
            Case 1
                elementDofs = 6
                elementNodes = 3
                coords = New Double(3, 2) {}
                stiffnessMatrix = New Double(6, 6) {}
                massMatrix = New Double(6, 6) {}
                stageMatrix = New Double(6, 6) {}
                boltMatrix = New Double(12, 12) {}
            Case 2
                elementDofs = 12
                elementNodes = 6
                coords = New Double(6, 2) {}
                stiffnessMatrix = New Double(12, 12) {}
                massMatrix = New Double(12, 12) {}
                stageMatrix = New Double(12, 12) {}
                boltMatrix = New Double(24, 24) {}
            Case 3
                elementDofs = 8
                elementNodes = 4
                coords = New Double(4, 2) {}
                stiffnessMatrix = New Double(8, 8) {}
                massMatrix = New Double(8, 8) {}
                stageMatrix = New Double(8, 8) {}
                boltMatrix = New Double(16, 16) {}
            Case 4
                elementDofs = 16
                elementNodes = 8
                coords = New Double(8, 2) {}
                stiffnessMatrix = New Double(16, 16) {}
                massMatrix = New Double(16, 16) {}
                stageMatrix = New Double(16, 16) {}
                boltMatrix = New Double(32, 32) {}
        End Select

        ' columnHeights is rebuilt from zero on every call; the element, bolt, geosynthetic and
        ' liner passes each raise it through ComputeColumnHeights.
        For idx = 1 To equationCount
            columnHeights(idx) = 0
        Next

        bandwidth = 0

        ' Each steering row holds the element's equation numbers interleaved as x, y per node,
        ' taken through the local node numbers of LocalElements. The same table is used later for
        ' assembly and by UpdateStrainHistory.
        For elem = 1 To elementCount
            For idx = 1 To elementNodes
                steering(elem, 2 * idx - 1) = xDof(ModelData.LocalElements(elem).Nodes(idx))
                steering(elem, 2 * idx) = yDof(ModelData.LocalElements(elem).Nodes(idx))
            Next
            FemKernels.ComputeColumnHeights(columnHeights, steering, elementDofs, elem)
            ' The bandwidth is the largest value ComputeBandwidth returns over all steering rows;
            ' it sets the width of the band matrices allocated below.
            If bandwidth < SpectrumSolver.ComputeBandwidth(steering, elem, elementDofs) Then
                bandwidth = SpectrumSolver.ComputeBandwidth(steering, elem, elementDofs)
            End If
        Next

        ' Bolt elements
        boltCount = 0
        ' Bolts are counted first so that boltSteering is sized to exactly the bolts whose
        ' ModelType equals resource string 18502 and whose Stage is at or below this stage. The
        ' second loop fills the rows in the same order, and the assembly loop further down depends
        ' on that order.
        For elem = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(elem).ModelType = ResourceStrings.GetString(18502) And ModelData.BoltElements(elem).Stage <= stage Then
                boltCount = boltCount + 1
            End If
        Next

        ' A bolt joins two plane elements, so its row holds the equation numbers of both: twice
        ' the dofs of one element, that is 12, 24, 16 or 32.
        Select Case SolverState.Mode
            Case 1
                boltSteering = New Integer(boltCount, 12) {}
            Case 2
                boltSteering = New Integer(boltCount, 24) {}
            Case 3
                boltSteering = New Integer(boltCount, 16) {}
            Case 4
                boltSteering = New Integer(boltCount, 32) {}
        End Select

        boltCount = 0
        For elem = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(elem).ModelType = ResourceStrings.GetString(18502) And ModelData.BoltElements(elem).Stage <= stage Then

                boltCount = boltCount + 1

                ' The first half of a bolt row is the x, y pairs of the nodes of PlaneElement(1),
                ' the second half those of PlaneElement(2), in element node order; the four mode
                ' blocks differ only in the number of nodes per element.
                If SolverState.Mode = 1 Then
                    boltSteering(boltCount, 1) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 2) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 3) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 4) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 5) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 6) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 7) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 8) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 9) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 10) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 11) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 12) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    ' Bolt rows raise both the column heights and the bandwidth, as plane elements
                    ' do.
                    FemKernels.ComputeColumnHeights(columnHeights, boltSteering, 12, boltCount)
                    If bandwidth < SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 12) Then
                        bandwidth = SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 12)
                    End If
                End If

                If SolverState.Mode = 2 Then
                    boltSteering(boltCount, 1) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 2) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 3) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 4) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 5) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 6) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 7) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 8) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 9) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 10) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 11) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 12) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 13) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 14) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 15) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 16) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 17) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 18) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 19) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 20) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 21) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 22) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 23) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 24) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(6)).LocalName)
                    FemKernels.ComputeColumnHeights(columnHeights, boltSteering, 24, boltCount)
                    If bandwidth < SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 24) Then
                        bandwidth = SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 24)
                    End If
                End If

                If SolverState.Mode = 3 Then
                    boltSteering(boltCount, 1) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 2) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 3) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 4) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 5) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 6) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 7) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 8) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 9) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 10) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 11) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 12) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 13) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 14) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 15) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 16) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    FemKernels.ComputeColumnHeights(columnHeights, boltSteering, 16, boltCount)
                    If bandwidth < SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 16) Then
                        bandwidth = SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 16)
                    End If
                End If

                If SolverState.Mode = 4 Then
                    boltSteering(boltCount, 1) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 2) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 3) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 4) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 5) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 6) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 7) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 8) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 9) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 10) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 11) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 12) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 13) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(7)).LocalName)
                    boltSteering(boltCount, 14) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(7)).LocalName)
                    boltSteering(boltCount, 15) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(8)).LocalName)
                    boltSteering(boltCount, 16) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(1)).Nodes(8)).LocalName)
                    boltSteering(boltCount, 17) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 18) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(1)).LocalName)
                    boltSteering(boltCount, 19) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 20) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(2)).LocalName)
                    boltSteering(boltCount, 21) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 22) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(3)).LocalName)
                    boltSteering(boltCount, 23) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 24) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(4)).LocalName)
                    boltSteering(boltCount, 25) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 26) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(5)).LocalName)
                    boltSteering(boltCount, 27) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 28) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(6)).LocalName)
                    boltSteering(boltCount, 29) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(7)).LocalName)
                    boltSteering(boltCount, 30) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(7)).LocalName)
                    boltSteering(boltCount, 31) = xDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(8)).LocalName)
                    boltSteering(boltCount, 32) = yDof(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(elem).PlaneElement(2)).Nodes(8)).LocalName)
                    FemKernels.ComputeColumnHeights(columnHeights, boltSteering, 32, boltCount)
                    If bandwidth < SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 32) Then
                        bandwidth = SpectrumSolver.ComputeBandwidth(boltSteering, boltCount, 32)
                    End If
                End If

            End If
        Next

        ' Geosynthetic elements
        geoCount = 0
        ' Geosynthetics active at this stage are counted to size Lookup at four columns per
        ' element: x and y of each of its two nodes.
        For elem = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(elem).Stage <= stage Then
                geoCount = geoCount + 1
            End If
        Next

        SolverState.Lookup = New Integer(geoCount, 4) {}

        geoCount = 0
        For elem = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(elem).Stage <= stage Then
                geoCount = geoCount + 1
                For idx = 1 To 2
                    ' A zero equation number is kept as zero, which marks a direction without an
                    ' equation for the assembly routines.
                    If xDof(ModelData.NodeNumbers(ModelData.GeosyntheticElements(elem).Nodes(idx)).LocalName) = 0 Then
                        SolverState.Lookup(geoCount, 2 * idx - 1) = 0
                    Else
                        SolverState.Lookup(geoCount, 2 * idx - 1) = xDof(ModelData.NodeNumbers(ModelData.GeosyntheticElements(elem).Nodes(idx)).LocalName)
                    End If
                    If yDof(ModelData.NodeNumbers(ModelData.GeosyntheticElements(elem).Nodes(idx)).LocalName) = 0 Then
                        SolverState.Lookup(geoCount, 2 * idx) = 0
                    Else
                        SolverState.Lookup(geoCount, 2 * idx) = yDof(ModelData.NodeNumbers(ModelData.GeosyntheticElements(elem).Nodes(idx)).LocalName)
                    End If
                Next
                ' Geosynthetic rows raise the column heights only; the bandwidth comes from the
                ' other element kinds.
                FemKernels.ComputeColumnHeights(columnHeights, SolverState.Lookup, 4, geoCount)
            End If
        Next

        ' Liner elements
        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
            End If
        Next

        ' Table gets six columns per active liner: for each of its two liner nodes, the equation
        ' numbers held in Buffer, Weights and Offsets. CollectNodeDisplacements reads columns 1,
        ' 2, 4 and 5 as translations and columns 3 and 6 as rotations.
        SolverState.Table = New Integer(linerCount, 6) {}

        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
                For idx = 1 To 2
                    SolverState.Table(linerCount, 3 * idx - 2) = SolverState.Buffer(ModelData.LinerElements(elem).LNodes(idx))
                    SolverState.Table(linerCount, 3 * idx - 1) = SolverState.Weights(ModelData.LinerElements(elem).LNodes(idx))
                    SolverState.Table(linerCount, 3 * idx) = SolverState.Offsets(ModelData.LinerElements(elem).LNodes(idx))
                Next
                FemKernels.ComputeColumnHeights(columnHeights, SolverState.Table, 6, linerCount)
                If bandwidth < SpectrumSolver.ComputeBandwidth(SolverState.Table, linerCount, 6) Then
                    bandwidth = SpectrumSolver.ComputeBandwidth(SolverState.Table, linerCount, 6)
                End If
            End If
        Next

        ' Prefix sum: afterwards columnHeights(i) is the running total of heights up to equation
        ' i. Example: heights 1, 2, 3 become 1, 3, 6.
        For idx = 2 To equationCount
            columnHeights(idx) = columnHeights(idx) + columnHeights(idx - 1)
        Next

        ' Band storage: row i holds the diagonal in column 1 and entry (i, i + c - 1) in column c,
        ' for c up to bandwidth + 1; ComputeFrequency scales it in this layout. Both arrays are
        ' allocated again here, replacing what the caller passed.
        stiffness = New Double(equationCount, bandwidth + 1) {}
        mass = New Double(equationCount, bandwidth + 1) {}

        For idx = 1 To equationCount
            lumpedMass(idx) = 0
            For col = 1 To bandwidth + 1
                stiffness(idx, col) = 0
                mass(idx, col) = 0
            Next
        Next

        ' Second pass over plane elements: coordinates come through GlobalName, while youngModuli
        ' and the steering row are indexed by the local element number elem.
        For elem = 1 To elementCount

            For idx = 1 To elementNodes
                coords(idx, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).XCoordinate
                coords(idx, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).YCoordinate
            Next

            ' Element stiffness from the current modulus youngModuli(elem), with material rows 2
            ' and 3 of SolverState.Matrix and SolverState.Stare passed in the same order
            ' InitializeElementArrays passes them to ComputeLayerResponse.
            FiniteElementMath.BuildElementMatrices(SolverState.Mode, gaussCount, ModelData.LocalElements(elem).GlobalName, SolverState.Stare, coords, youngModuli(elem), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), stiffnessMatrix)
            ' A stage-dependent element matrix is built into stageMatrix and combined with the
            ' element stiffness by AddMatrixBlock before the stiffness is scattered.
            ElementShapeFunctions.AssembleElements(ModelData.LocalElements(elem).GlobalName, stageMatrix, stage)
            FemKernels.AddMatrixBlock(elementDofs, stiffnessMatrix, stageMatrix)
            ' Row 4 of the material table divided by 10 is passed as the mass density, the same
            ' scaling used by InitializeElementArrays and by the absorbent boundaries.
            SpectrumSolver.BuildElementStiffness(SolverState.Mode, gaussCount, elem, coords, SolverState.Matrix(4, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType) / 10, massMatrix, massType)

            ' massType picks the storage path; a value other than 1 or 2 scatters nothing for the
            ' element.
            Select Case massType
                Case 1
                    SpectrumSolver.AccumulateLoads(mass, massMatrix, steering, elem)
                    SpectrumSolver.AccumulateLoads(stiffness, stiffnessMatrix, steering, elem)
                Case 2
                    ApplySpringForces(lumpedMass, massMatrix, steering, elem)
                    SpectrumSolver.AccumulateMatrix(stiffness, stiffnessMatrix, steering, elem)
            End Select

        Next

        ' Liner mass: rows 1 and 2 of coords are reused for the two liner end points, since the
        ' plane-element loop has finished with them.
        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
                ' A fresh 6 by 6 matrix per liner, three equations at each of its two ends,
                ' matching the Table row.
                massMatrix = New Double(6, 6) {}
                coords(1, 1) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(1)).XCoordinate
                coords(1, 2) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(1)).YCoordinate
                coords(2, 1) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(2)).XCoordinate
                coords(2, 2) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(2)).YCoordinate
                Select Case massType
                    Case 1
                        SpectrumSolver.BuildTriangleMatrix(massMatrix, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).area, coords)
                        SpectrumSolver.AccumulateLoads(mass, massMatrix, SolverState.Table, linerCount)
                    Case 2
                        SpectrumSolver.BuildPlateMatrix(massMatrix, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).area, coords)
                        ApplySpringForces(lumpedMass, massMatrix, SolverState.Table, linerCount)
                End Select
            End If
        Next

        ' Bolt stiffness uses the same filter and order as the steering loop above, so boltIndex
        ' picks the matching boltSteering row.
        boltIndex = 0
        For elem = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(elem).ModelType = ResourceStrings.GetString(18502) And ModelData.BoltElements(elem).Stage <= stage Then
                boltIndex = boltIndex + 1
                Select Case SolverState.Mode
                    Case 1
                        ' Modes 1 and 3 build the bolt matrix with BuildTrussElement, modes 2 and
                        ' 4 with ComputeBeamGeometry; all write into boltMatrix, which is sized
                        ' for two elements.
                        ElementShapeFunctions.BuildTrussElement(boltMatrix, elem)
                        Select Case massType
                            Case 1
                                SpectrumSolver.AccumulateLoads(stiffness, boltMatrix, boltSteering, boltIndex)
                            Case 2
                                SpectrumSolver.AccumulateMatrix(stiffness, boltMatrix, boltSteering, boltIndex)
                        End Select
                    Case 2
                        BeamGeometry.ComputeBeamGeometry(boltMatrix, elem)
                        Select Case massType
                            Case 1
                                SpectrumSolver.AccumulateLoads(stiffness, boltMatrix, boltSteering, boltIndex)
                            Case 2
                                SpectrumSolver.AccumulateMatrix(stiffness, boltMatrix, boltSteering, boltIndex)
                        End Select
                    Case 3
                        ElementShapeFunctions.BuildTrussElement(boltMatrix, elem)
                        Select Case massType
                            Case 1
                                SpectrumSolver.AccumulateLoads(stiffness, boltMatrix, boltSteering, boltIndex)
                            Case 2
                                SpectrumSolver.AccumulateMatrix(stiffness, boltMatrix, boltSteering, boltIndex)
                        End Select
                    Case 4
                        BeamGeometry.ComputeBeamGeometry(boltMatrix, elem)
                        Select Case massType
                            Case 1
                                SpectrumSolver.AccumulateLoads(stiffness, boltMatrix, boltSteering, boltIndex)
                            Case 2
                                SpectrumSolver.AccumulateMatrix(stiffness, boltMatrix, boltSteering, boltIndex)
                        End Select
                End Select
            End If
        Next

        ' Geosynthetic stiffness: the counter again follows the Lookup fill order, so each matrix
        ' is scattered through its own row.
        geoCount = 0
        For elem = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(elem).Stage <= stage Then
                geoCount = geoCount + 1
                geoMatrix = New Double(4, 4) {}
                ElementShapeFunctions.BuildRodElement(geoMatrix, elem)
                Select Case massType
                    Case 1
                        SpectrumSolver.AccumulateLoads(stiffness, geoMatrix, SolverState.Lookup, geoCount)
                    Case 2
                        SpectrumSolver.AccumulateMatrix(stiffness, geoMatrix, SolverState.Lookup, geoCount)
                End Select
            End If
        Next

        ' Liner stiffness is assembled last, through the Table rows in the order they were filled.
        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
                linerMatrix = New Double(6, 6) {}
                ElementShapeFunctions.BuildElementMatrix(elem, linerMatrix)
                Select Case massType
                    Case 1
                        SpectrumSolver.AccumulateLoads(stiffness, linerMatrix, SolverState.Table, linerCount)
                    Case 2
                        SpectrumSolver.AccumulateMatrix(stiffness, linerMatrix, SolverState.Table, linerCount)
                End Select
            End If
        Next

    End Sub


    ''' <summary>
    ''' Builds the skyline (profile) vectors of stiffness, mass and damping for the time
    ''' integration. Column heights come from the plane-element and active-liner steering rows, a
    ''' prefix sum turns them into diagonal addresses, and the last address sizes the three vectors.
    ''' Each element's stiffness, mass and Rayleigh damping alpha M + beta K are then scattered with
    ''' MatrixBuilder, and liners add their own mass, stiffness and damping. This routine assembles
    ''' no bolts or geosynthetics.
    ''' </summary>
    Public Sub InitializeElementArrays(ByRef dampingSource As Short, ByRef gaussCount As Short, ByRef elementCount As Integer, ByRef equationCount As Integer, ByRef stiffness As Double(), ByRef mass As Double(), ByRef dampingMatrix As Double(), ByRef workspace As Double(), ByRef columnHeights As Integer(), ByRef steering As Integer(,), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer, ByRef massType As Short, ByRef dampingRatios As Double(), ByRef frequency As Double, ByRef youngModuli As Double())

        Dim alphaR, betaR As Double
        Dim secondFrequency As Double
        Dim idx, elem, total As Integer
        Dim elementDofs, elementNodes As Short
        Dim elementStiffness(,), elementMass(,), elementDamping(,), coords(,) As Double
        Dim linerCount As Short
        Dim linerStiffness(,) As Double

        Select Case SolverState.Mode
            Case 1
                elementDofs = 6
                elementNodes = 3
                coords = New Double(3, 2) {}
                elementStiffness = New Double(6, 6) {}
                elementMass = New Double(6, 6) {}
                elementDamping = New Double(6, 6) {}
            Case 2
                elementDofs = 12
                elementNodes = 6
                coords = New Double(6, 2) {}
                elementStiffness = New Double(12, 12) {}
                elementMass = New Double(12, 12) {}
                elementDamping = New Double(12, 12) {}
            Case 3
                elementDofs = 8
                elementNodes = 4
                coords = New Double(4, 2) {}
                elementStiffness = New Double(8, 8) {}
                elementMass = New Double(8, 8) {}
                elementDamping = New Double(8, 8) {}
            Case 4
                elementDofs = 16
                elementNodes = 8
                coords = New Double(8, 2) {}
                elementStiffness = New Double(16, 16) {}
                elementMass = New Double(16, 16) {}
                elementDamping = New Double(16, 16) {}
        End Select

        For idx = 1 To equationCount
            columnHeights(idx) = 0
        Next

        ' The steering rows are rebuilt here as in RunAnalysis, so the same table serves this
        ' assembly and the strain recovery in UpdateStrainHistory.
        For elem = 1 To elementCount
            For idx = 1 To elementNodes
                steering(elem, 2 * idx - 1) = xDof(ModelData.LocalElements(elem).Nodes(idx))
                steering(elem, 2 * idx) = yDof(ModelData.LocalElements(elem).Nodes(idx))
            Next
            FemKernels.ComputeColumnHeights(columnHeights, steering, elementDofs, elem)
        Next

        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
            End If
        Next

        ' Table is rebuilt with the same filter and order as in RunAnalysis, so this routine,
        ' CollectNodeDisplacements and RecordStageResults agree on which row belongs to which
        ' liner.
        SolverState.Table = New Integer(linerCount, 6) {}

        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
                For idx = 1 To 2
                    SolverState.Table(linerCount, 3 * idx - 2) = SolverState.Buffer(ModelData.LinerElements(elem).LNodes(idx))
                    SolverState.Table(linerCount, 3 * idx - 1) = SolverState.Weights(ModelData.LinerElements(elem).LNodes(idx))
                    SolverState.Table(linerCount, 3 * idx) = SolverState.Offsets(ModelData.LinerElements(elem).LNodes(idx))
                Next
                FemKernels.ComputeColumnHeights(columnHeights, SolverState.Table, 6, linerCount)
            End If
        Next

        For idx = 2 To equationCount
            columnHeights(idx) = columnHeights(idx) + columnHeights(idx - 1)
        Next

        ' The last diagonal address is the number of stored entries. Example: heights 1, 2, 3 give
        ' addresses 1, 3, 6 and vectors with six entries above index 0.
        total = columnHeights(equationCount)
        stiffness = New Double(total) {}
        mass = New Double(total) {}
        dampingMatrix = New Double(total) {}

        For idx = 1 To total
            stiffness(idx) = 0
            mass(idx) = 0
            dampingMatrix(idx) = 0
        Next

        For elem = 1 To elementCount

            For idx = 1 To elementNodes
                coords(idx, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).XCoordinate
                coords(idx, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).YCoordinate
            Next

            ' Element stiffness from ComputeLayerResponse with the current equivalent-linear
            ' modulus youngModuli(elem); rows 2 and 3 of the material table fill its Poisson's
            ' ratio and thickness parameters.
            ComputeLayerResponse(SolverState.Mode, gaussCount, ModelData.LocalElements(elem).GlobalName, SolverState.Stare, coords, youngModuli(elem), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), elementStiffness)
            ' Element mass from ComputeElementMatrix, consistent or lumped as massType says, with
            ' row 4 divided by 10 as the density.
            ComputeElementMatrix(SolverState.Mode, gaussCount, elem, coords, SolverState.Matrix(4, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType) / 10, elementMass, massType)

            ' dampingSource 1 takes the Rayleigh coefficients straight from material rows 9 and
            ' 10; otherwise they come from the element's damping ratio and the first frequency. If
            ' DampingMethod matches neither resource string, alphaR and betaR keep the previous
            ' element's values, zero for the first element.
            If dampingSource = 1 Then
                alphaR = SolverState.Matrix(9, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType)
                betaR = SolverState.Matrix(10, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType)
            Else
                If SolverState.DampingMethod = ResourceStrings.GetString(18871) Then
                    ' Single-frequency form: alpha = zeta * w and beta = zeta / w. Example: zeta
                    ' 0.05 and w 10 give alpha 0.5 and beta 0.005, and at w the two terms give
                    ' 0.025 each, 0.05 in all.
                    alphaR = dampingRatios(elem) * frequency
                    betaR = dampingRatios(elem) / frequency
                End If
                ' Two-frequency form, with the second frequency equal to SolverState.nDamping times
                ' the first. Example: zeta = 0.05, w1 = 10 and Tension = 3 give w2 = 30. Then
                ' alpha = 2 * 0.05 * 10 * 30 / 40 = 0.75 and beta = 0.1 / 40 = 0.0025.
                If SolverState.DampingMethod = ResourceStrings.GetString(18856) Then
                    secondFrequency = SolverState.nDamping * frequency
                    alphaR = 2 * dampingRatios(elem) * frequency * secondFrequency / (frequency + secondFrequency)
                    betaR = 2 * dampingRatios(elem) * 1 / (frequency + secondFrequency)
                End If
            End If

            ' The damping is formed before the three scatters, so mass, stiffness and damping all
            ' land at the same skyline addresses through one steering row.
            MultiplyMatrixAdd(alphaR, betaR, elementMass, elementStiffness, elementDamping)

            FemKernels.MatrixBuilder(mass, elementMass, steering, columnHeights, elementDofs, elem)
            FemKernels.MatrixBuilder(stiffness, elementStiffness, steering, columnHeights, elementDofs, elem)
            FemKernels.MatrixBuilder(dampingMatrix, elementDamping, steering, columnHeights, elementDofs, elem)

        Next

        ' Liner pass: Table row linerCount is the one filled above for the same liner, because the
        ' filter and order are the same.
        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then

                linerCount = linerCount + 1

                ' Fresh 6 by 6 arrays per liner replace the plane-element sizes, which the element
                ' loop no longer needs.
                elementMass = New Double(6, 6) {}
                linerStiffness = New Double(6, 6) {}
                elementDamping = New Double(6, 6) {}

                coords(1, 1) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(1)).XCoordinate
                coords(1, 2) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(1)).YCoordinate
                coords(2, 1) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(2)).XCoordinate
                coords(2, 2) = ModelData.NodeLiners(ModelData.LinerElements(elem).LNodes(2)).YCoordinate

                ' massType picks which SpectrumSolver builder fills the liner mass; both take the
                ' beam material's density and area and the two end coordinates.
                Select Case massType
                    Case 1
                        SpectrumSolver.BuildTriangleMatrix(elementMass, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).area, coords)
                    Case 2
                        SpectrumSolver.BuildPlateMatrix(elementMass, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).Density, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).area, coords)
                End Select

                FemKernels.MatrixBuilder(mass, elementMass, SolverState.Table, columnHeights, 6, linerCount)
                ElementShapeFunctions.BuildElementMatrix(elem, linerStiffness)
                FemKernels.MatrixBuilder(stiffness, linerStiffness, SolverState.Table, columnHeights, 6, linerCount)
                ' Liner damping uses the beam material's own AlfaR and BetaR, not the ratio-based
                ' coefficients of the soil elements.
                MultiplyMatrixAdd(ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).AlfaR, ModelData.BeamMaterials(ModelData.LinerElements(elem).MaterialType).BetaR, elementMass, linerStiffness, elementDamping)
                FemKernels.MatrixBuilder(dampingMatrix, elementDamping, SolverState.Table, columnHeights, 6, linerCount)

            End If
        Next

    End Sub


    ''' <summary>
    ''' Element stiffness K = sum over the Gauss points of B^T D B times detJ, the weight,
    ''' radiusFactor and thickness. D comes from the stress state (1 and 2 three components, 3 four)
    ''' and B from the global shape-function derivatives. stiffness is cleared first and then
    ''' receives each point's contribution, so it must be at least dofCount by dofCount.
    ''' </summary>
    Public Sub ComputeLayerResponse(ByRef elementType As Integer, ByRef gaussCount As Integer, ByRef element As Integer, ByRef stressState As Integer, ByRef coords As Double(,), ByRef youngModulus As Double, ByRef poissonRatio As Single, ByRef thickness As Single, ByRef stiffness As Double(,))

        Dim factor As Double
        Dim jacobian(2, 2) As Double
        Dim inverse(2, 2) As Double
        Dim determinant As Double
        Dim point As Short
        Dim components, dofCount, nodeCount, dims As Short
        Dim derivatives(,), globalDerivatives(,), elasticity(,) As Double
        Dim shape() As Double
        Dim radiusFactor As Double
        Dim gaussPoints(,) As Double
        Dim weights() As Double
        Dim bMatrix(,), bTransposed(,), product(,), elementMatrix(,) As Double

        Select Case elementType
            Case 1
                derivatives = New Double(2, 3) {}
                globalDerivatives = New Double(2, 3) {}
                shape = New Double(3) {}
                nodeCount = 3
                dofCount = 6
            Case 2
                derivatives = New Double(2, 6) {}
                globalDerivatives = New Double(2, 6) {}
                shape = New Double(6) {}
                nodeCount = 6
                dofCount = 12
            Case 3
                derivatives = New Double(2, 4) {}
                globalDerivatives = New Double(2, 4) {}
                shape = New Double(4) {}
                nodeCount = 4
                dofCount = 8
            Case 4
                derivatives = New Double(2, 8) {}
                globalDerivatives = New Double(2, 8) {}
                shape = New Double(8) {}
                nodeCount = 8
                dofCount = 16
        End Select

        dims = 2

        ' stressState sets the number of strain components and which elasticity matrix is built; a
        ' value other than 1 to 3 leaves components at zero and elasticity unset.
        Select Case stressState
            Case 1
                components = 3
                elasticity = New Double(components, components) {}
                FiniteElementMath.FillPlaneStressMatrix(elasticity, youngModulus, poissonRatio)
            Case 2
                components = 3
                elasticity = New Double(components, components) {}
                FiniteElementMath.FillPlaneStrainMatrix(elasticity, youngModulus, poissonRatio)
            Case 3
                components = 4
                elasticity = New Double(components, components) {}
                FiniteElementMath.FillSolidElasticityMatrix(elasticity, youngModulus, poissonRatio)
        End Select

        ' Work arrays follow the component and dof counts: B is components by dofCount and its
        ' transpose dofCount by components.
        gaussPoints = New Double(gaussCount, 2) {}
        weights = New Double(gaussCount) {}
        bMatrix = New Double(components, dofCount) {}
        bTransposed = New Double(dofCount, components) {}
        product = New Double(components, dofCount) {}
        elementMatrix = New Double(dofCount, dofCount) {}

        FiniteElementMath.ZeroMatrixBlock(stiffness, dofCount, dofCount)

        If elementType = 1 Or elementType = 2 Then
            FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, gaussCount)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, gaussCount)
        End If

        For point = 1 To gaussCount

            Select Case elementType
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(derivatives, shape, gaussPoints, point)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(derivatives, shape, gaussPoints, point)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(derivatives, shape, gaussPoints, point)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(derivatives, shape, gaussPoints, point)
            End Select

            FiniteElementMath.MultiplyMatrices(derivatives, coords, jacobian, dims, nodeCount, dims)
            FiniteElementMath.InvertTwoByTwo(jacobian, inverse, determinant)
            FiniteElementMath.MultiplyMatrices(inverse, derivatives, globalDerivatives, dims, dims, nodeCount)
            FiniteElementMath.ZeroMatrixBlock(bMatrix, components, dofCount)

            Select Case stressState
                Case 1
                    FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                    radiusFactor = 1
                Case 2
                    FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                    radiusFactor = 1
                Case 3
                    ' When SolverState.AnalysisCode is 1, AccumulateWeightedDot builds B and also sets
                    ' radiusFactor. Every other path fixes radiusFactor at 1.
                    If SolverState.AnalysisCode = 1 Then
                        FiniteElementMath.AccumulateWeightedDot(bMatrix, globalDerivatives, shape, coords, radiusFactor, nodeCount)
                    Else
                        FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                        radiusFactor = 1
                    End If
            End Select

            ' D B first, then B^T times that product, giving the dofCount by dofCount matrix of
            ' one point before weighting.
            FiniteElementMath.MultiplyMatrices(elasticity, bMatrix, product, components, components, dofCount)
            FiniteElementMath.CopyTransposedMatrix(bTransposed, bMatrix, components, dofCount)
            FiniteElementMath.MultiplyMatrices(bTransposed, product, elementMatrix, dofCount, components, dofCount)

            If elementType = 1 Or elementType = 2 Then
                ' Example: det 2, weight 0.5, radiusFactor 1 and thickness 1 give 0.5 for a
                ' triangle, with its reference-triangle 0.5, and 1 for a quadrilateral.
                factor = 0.5 * determinant * weights(point) * radiusFactor * thickness
            Else
                factor = determinant * weights(point) * radiusFactor * thickness
            End If

            FiniteElementMath.ScaleMatrix(elementMatrix, factor, dofCount, dofCount)
            FiniteElementMath.AddMatrices(stiffness, elementMatrix, dofCount, dofCount)

        Next

    End Sub


    ''' <summary>
    ''' Element mass matrix. It integrates the shape-function product that BuildTransformation
    ''' builds, scaled by detJ, weight and density, over the Gauss points. With massType 2 it then
    ''' lumps the result: the diagonal is rescaled so that its x entries add up to density times
    ''' element area, and every off-diagonal entry is set to zero. The mass argument is cleared
    ''' first and must be dofCount square.
    ''' </summary>
    Public Sub ComputeElementMatrix(ByRef elementType As Integer, ByRef gaussCount As Integer, ByRef element As Integer, ByRef coords As Double(,), ByRef density As Single, ByRef mass As Double(,), ByRef massType As Integer)

        Dim col As Integer
        Dim elementMass(,) As Double
        Dim factor As Double
        Dim jacobian(2, 2) As Double
        Dim inverse(2, 2) As Double
        Dim determinant As Double
        Dim row As Short
        Dim dofCount, nodeCount, dims As Short
        Dim derivatives(,) As Double
        Dim shape() As Double
        Dim gaussPoints(,) As Double
        Dim weights() As Double
        Dim diffA, diffB, diffC As Double
        Dim area, diagonalSum, totalMass As Double
        Dim shapeDims As Short = 2

        Select Case elementType
            Case 1
                derivatives = New Double(2, 3) {}
                shape = New Double(3) {}
                nodeCount = 3
                dofCount = 6
            Case 2
                derivatives = New Double(2, 6) {}
                shape = New Double(6) {}
                nodeCount = 6
                dofCount = 12
            Case 3
                derivatives = New Double(2, 4) {}
                shape = New Double(4) {}
                nodeCount = 4
                dofCount = 8
            Case 4
                derivatives = New Double(2, 8) {}
                shape = New Double(8) {}
                nodeCount = 8
                dofCount = 16
        End Select

        elementMass = New Double(dofCount, dofCount) {}
        dims = 2
        gaussPoints = New Double(gaussCount, 2) {}
        weights = New Double(gaussCount) {}

        FiniteElementMath.ZeroMatrixBlock(mass, dofCount, dofCount)

        If elementType = 1 Or elementType = 2 Then
            FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, gaussCount)
        Else
            FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, gaussCount)
        End If

        For row = 1 To gaussCount

            Select Case elementType
                Case 1
                    FiniteElementMath.FillLinearShapeFunctions(derivatives, shape, gaussPoints, row)
                Case 2
                    FiniteElementMath.FillQuadraticShapeFunctions(derivatives, shape, gaussPoints, row)
                Case 3
                    FiniteElementMath2.ComputeElementJacobian(derivatives, shape, gaussPoints, row)
                Case 4
                    FiniteElementMath.FillCubicShapeFunctions(derivatives, shape, gaussPoints, row)
            End Select

            FiniteElementMath.MultiplyMatrices(derivatives, coords, jacobian, dims, nodeCount, dims)
            FiniteElementMath.InvertTwoByTwo(jacobian, inverse, determinant)
            ' elementMass is overwritten at each point and then scaled and added, so mass ends as
            ' the sum over the points.
            SpectrumSolver.BuildTransformation(elementMass, shape, dofCount, shapeDims)

            If elementType = 1 Or elementType = 2 Then
                ' Triangles carry the 0.5 of the reference triangle's area, as in the stiffness
                ' routines.
                factor = 0.5 * determinant * weights(row) * density
            Else
                factor = determinant * weights(row) * density
            End If

            FiniteElementMath.ScaleMatrix(elementMass, factor, dofCount, dofCount)
            FiniteElementMath.AddMatrices(mass, elementMass, dofCount, dofCount)

        Next

        ' Lumped mass matrix
        If massType = 2 Then

            ' Element area by the shoelace rule from the first three nodes. Example: (0,0), (2,0),
            ' (0,1) give diffA -1, diffB 1, diffC 0 and area 0.5 * |2| = 1.
            If elementType = 1 Or elementType = 2 Then
                diffA = coords(2, 2) - coords(3, 2)
                diffB = coords(3, 2) - coords(1, 2)
                diffC = coords(1, 2) - coords(2, 2)
                area = 0.5 * Abs(coords(1, 1) * diffA + coords(2, 1) * diffB + coords(3, 1) * diffC)
            End If

            ' Quadrilaterals are split into triangles 1-2-3 and 1-3-4 and the two areas added.
            ' Example: the unit square (0,0), (1,0), (1,1), (0,1) gives 0.5 + 0.5 = 1. Six- and
            ' eight-node elements use only these first corner nodes.
            If elementType = 3 Or elementType = 4 Then
                diffA = coords(2, 2) - coords(3, 2)
                diffB = coords(3, 2) - coords(1, 2)
                diffC = coords(1, 2) - coords(2, 2)
                area = 0.5 * Abs(coords(1, 1) * diffA + coords(2, 1) * diffB + coords(3, 1) * diffC)
                diffA = coords(3, 2) - coords(4, 2)
                diffB = coords(4, 2) - coords(1, 2)
                diffC = coords(1, 2) - coords(3, 2)
                area += 0.5 * Abs(coords(1, 1) * diffA + coords(3, 1) * diffB + coords(4, 1) * diffC)
            End If

            ' No thickness enters the lumped total, only density times area.
            totalMass = density * area

            diagonalSum = 0
            ' Only the odd rows, the x directions, are summed; scaling every diagonal by totalMass
            ' over that sum makes the x diagonals add up to the element mass. Example: x diagonals
            ' summing to 0.4 with totalMass 2 are each multiplied by 5.
            For row = 1 To UBound(mass, 1) Step 2
                diagonalSum += mass(row, row)
            Next

            For row = 1 To UBound(mass, 1)
                mass(row, row) = mass(row, row) * totalMass / diagonalSum
            Next

            ' Off-diagonal terms are dropped after the rescaling, leaving a diagonal matrix.
            For row = 1 To dofCount
                For col = 1 To dofCount
                    If row <> col Then mass(row, col) = 0
                Next
            Next

        End If

    End Sub


    ''' <summary>
    ''' Forms result = alpha * first + beta * second entry by entry; InitializeElementArrays uses it
    ''' for the Rayleigh damping alpha M + beta K. The size comes from the first upper bound of
    ''' second, so first and result must be at least as large. Example: alpha 0.5, beta 0.005, M
    ''' entry 2 and K entry 100 give 1.5.
    ''' </summary>
    Public Sub MultiplyMatrixAdd(ByRef alpha As Double, ByRef beta As Double, ByRef first As Double(,), ByRef second As Double(,), ByRef result As Double(,))

        Dim row, col As Short
        Dim size As Short = UBound(second, 1)

        For row = 1 To size
            For col = 1 To size
                result(row, col) = alpha * first(row, col) + beta * second(row, col)
            Next
        Next

    End Sub


    ''' <summary>
    ''' Adds point terms to the assembled vectors. RunTimeHistory passes the stiffness, mass and
    ''' damping skyline vectors as forces, accelerations and dashpots, and columnHeights as
    ''' equationMap, so each term lands at the diagonal address of its equation. Active springs add
    ''' their x and y values, SeismicInput 2 adds the penalty value to the mass at
    ''' prescribed-acceleration nodes, and each absorbent-boundary node adds dashpots from the
    ''' material around it.
    ''' </summary>
    Public Sub AccumulateNodalLoads(ByRef loadCount As Integer, ByRef equationMap As Integer(), ByRef forces As Double(), ByRef accelerations As Double(), ByRef dashpots As Double(), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer, ByRef acceleration As Double)

        Dim nodesPerElement As Integer
        Dim sharedCount As Short
        Dim shearTerm, density, normalTerm As Double
        Dim element, item, node, other As Short
        Dim nodeName As Short
        Dim forceX, forceY As Double
        Dim direction As String

        For item = 1 To loadCount
            ' A spring is active from StageStart to StageEnd, both included.
            If ModelData.Springs(item).StageStart <= stage And ModelData.Springs(item).StageEnd >= stage Then
                nodeName = ModelData.Springs(item).Name
                forceX = ModelData.Springs(item).XCoordinate
                forceY = ModelData.Springs(item).YCoordinate
                forces(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = forces(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + forceX
                forces(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = forces(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + forceY
            End If
        Next

        ' With SeismicInput 2, the base acceleration is added to the x equation of each
        ' prescribed-acceleration node.
        If SolverState.SeismicInput = 2 Then
            For item = 1 To UBound(ModelData.PrescribedAccelerations, 1)
                nodeName = ModelData.PrescribedAccelerations(item).Name
                accelerations(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = accelerations(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + acceleration
            Next
        End If

        ' nodesPerElement sets how many node slots of each element are searched for the boundary
        ' node below.
        Select Case SolverState.Mode
            Case 1
                nodesPerElement = 3
            Case 2
                nodesPerElement = 6
            Case 3
                nodesPerElement = 4
            Case 4
                nodesPerElement = 8
        End Select

        ' Absorbent boundaries
        For item = 1 To UBound(ModelData.AbsorbentBoundaries, 1)

            nodeName = ModelData.AbsorbentBoundaries(item).Name
            sharedCount = 0
            density = 0
            shearTerm = 0
            normalTerm = 0

            ' Averages the density (row 4 divided by 10) and rows 14 and 15 of the material table
            ' over every element slot that holds the boundary node. Example: two elements with
            ' densities 2 and 1.8 after the division give 1.9.
            For element = 1 To UBound(ModelData.LocalElements, 1)
                For node = 1 To nodesPerElement
                    If ModelData.Elements(ModelData.LocalElements(element).GlobalName).Nodes(node) = nodeName Then
                        sharedCount = sharedCount + 1
                        density += SolverState.Matrix(4, ModelData.Elements(ModelData.LocalElements(element).GlobalName).MaterialType) / 10
                        shearTerm += SolverState.Matrix(14, ModelData.Elements(ModelData.LocalElements(element).GlobalName).MaterialType)
                        normalTerm += SolverState.Matrix(15, ModelData.Elements(ModelData.LocalElements(element).GlobalName).MaterialType)
                    End If
                Next
            Next

            density /= sharedCount
            shearTerm /= sharedCount
            normalTerm /= sharedCount

            ' Every entry with the same node name is applied on each pass of the outer loop, so a
            ' node listed under several entries has all of them added once per entry.
            For other = 1 To UBound(ModelData.AbsorbentBoundaries, 1)
                If ModelData.AbsorbentBoundaries(other).Name = nodeName Then

                    direction = ModelData.AbsorbentBoundaries(other).Dirrection

                    Select Case direction

                        Case ResourceStrings.GetString(18777)

                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18765) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18802) Then
                                ' Each dashpot is density times a speed term times the entry's
                                ' TributaryLength. Example: density 2, a row 15 term of 300 and
                                ' length 1.5 add 900 to the x diagonal.
                                dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * normalTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If
                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18802) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18765) Then
                                dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * shearTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If
                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18765) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18765) Then
                                dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * normalTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                                dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * shearTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If

                        Case ResourceStrings.GetString(18754)

                            ' This case replaces density and both speeds with the values of
                            ' material SolverState.MaterialBedRock, and swaps the roles: shear goes to x and
                            ' normal to y. Because the values are overwritten, a later entry for
                            ' the same node in the other direction uses these material values
                            ' instead of the average.
                            density = ModelData.Materials(SolverState.MaterialBedRock).Density
                            shearTerm = ModelData.Materials(SolverState.MaterialBedRock).ShearVelocity
                            normalTerm = ModelData.Materials(SolverState.MaterialBedRock).CompressionVelocity

                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18765) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18802) Then
                                dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * shearTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If
                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18802) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18765) Then
                                dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * normalTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If
                            If ModelData.AbsorbentBoundaries(other).XValue = ResourceStrings.GetString(18765) And ModelData.AbsorbentBoundaries(other).YValue = ResourceStrings.GetString(18765) Then
                                dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * shearTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                                dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = dashpots(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + density * normalTerm * ModelData.AbsorbentBoundaries(other).TributaryLength
                            End If

                    End Select

                End If
            Next

        Next

    End Sub


    ''' <summary>
    ''' Pins prescribed-displacement directions by a penalty. For each entry active at this stage,
    ''' 1e20 is added to the diagonal of its x or y equation unless that component equals resource
    ''' string 18692. With columnHeights as equationMap the addition lands on the diagonal address,
    ''' and the huge term outweighs the others, so that direction barely moves.
    ''' </summary>
    Public Sub ApplySupportPenalty(ByRef count As Integer, ByRef equationMap As Integer(), ByRef diagonal As Double(), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer)

        Dim item As Short
        Dim nodeName As Short

        For item = 1 To count
            If ModelData.PrescribedDisplacements(item).StageStart <= stage And ModelData.PrescribedDisplacements(item).StageEnd >= stage Then
                nodeName = ModelData.PrescribedDisplacements(item).Name
                If ModelData.PrescribedDisplacements(item).X <> ResourceStrings.GetString(18692) Then
                    diagonal(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) = diagonal(equationMap(xDof(ModelData.NodeNumbers(nodeName).LocalName))) + 1.0E+20
                End If
                If ModelData.PrescribedDisplacements(item).Y <> ResourceStrings.GetString(18692) Then
                    diagonal(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) = diagonal(equationMap(yDof(ModelData.NodeNumbers(nodeName).LocalName))) + 1.0E+20
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Writes the ground-motion force of the current step at the equation of every
    ''' prescribed-acceleration node active at this stage; RunTimeHistory passes xDof as
    ''' equationMap, so these are x equations. layer is the earthquake number, so SoilLayers(layer)
    ''' is the record being run. Step 0 writes nothing.
    ''' </summary>
    Public Sub AccumulateSoilForces(ByRef stage As Integer, ByRef equationMap As Integer(), ByRef yMap As Integer(), ByRef forces As Double(), ByRef stepIndex As Integer, ByRef scale As Double, ByRef layer As Integer, ByRef stepSize As Double, ByRef material As Integer, ByRef finished As Boolean, ByRef time As Double)

        Dim boundary As Short
        Dim nodeName As Short
        Dim density, shearVelocity As Double
        Dim layerValues() As Single
        Dim sample As Integer

        ' finished is only ever set to True here; once it is set, RunTimeHistory stops calling
        ' both load routines, so the remaining steps are free vibration.
        If Not SolverState.IsSealed AndAlso time >= Thicknesses(layer) Then
            finished = True
        End If

        If stepIndex <> 0 Then

            For boundary = 1 To UBound(ModelData.PrescribedAccelerations, 1)
                If ModelData.PrescribedAccelerations(boundary).StageStart <= stage And ModelData.PrescribedAccelerations(boundary).StageEnd >= stage Then

                    nodeName = ModelData.PrescribedAccelerations(boundary).Name
                    layerValues = SoilLayers(layer)

                    If SolverState.SeismicInput = 2 Then

                        ' With SeismicInput 2 the force is assigned, not added, as minus scale times the
                        ' current acceleration sample.
                        forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) = scale * -layerValues(stepIndex)

                    ElseIf SolverState.SeismicInput = 1 Then

                        ' With SeismicInput 1 the acceleration record is integrated by the trapezoid
                        ' rule up to this step. Samples 0, 1, 2 with stepSize 0.01 give 0.005 +
                        ' 0.015 = 0.02.
                        forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) = 0
                        For sample = 2 To stepIndex
                            forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) = forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) + 0.5 * (layerValues(sample - 1) + layerValues(sample)) * stepSize
                        Next
                        ' The integrated record becomes a force as minus density times shear
                        ' velocity of the given material (RunTimeHistory passes MaterialBedRock)
                        ' times the node's tributary length. Example: 0.02 with density 2,
                        ' velocity 200 and length 1 gives -8.
                        density = ModelData.Materials(material).Density
                        shearVelocity = ModelData.Materials(material).ShearVelocity
                        forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) = -forces(equationMap(ModelData.NodeNumbers(nodeName).LocalName)) * density * shearVelocity * ModelData.PrescribedAccelerations(boundary).TributaryLength

                    End If

                End If
            Next

        End If

    End Sub


    ''' <summary>
    ''' Writes the dynamic loads of the current step: each extra load active at this stage gets its
    ''' x and y values times the record sample, at the equations xDof and yDof give directly,
    ''' without an address map. It shares the finishing rule of AccumulateSoilForces and does
    ''' nothing at step 0.
    ''' </summary>
    Public Sub AccumulateDistributedLoads(ByRef count As Integer, ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef forces As Double(), ByRef stage As Integer, ByRef stepIndex As Integer, ByRef finished As Boolean, ByRef time As Double, ByRef layer As Integer)

        Dim item As Integer
        Dim nodeName As Integer

        If Not SolverState.IsSealed AndAlso time >= Thicknesses(layer) Then
            finished = True
        End If

        If stepIndex <> 0 Then
            ' Because the forces are assigned, an extra load on the same equation as a
            ' ground-motion force replaces it; RunTimeHistory calls this routine second.
            For item = 1 To count
                If ModelData.ExtraLoads(item).StageStart <= stage And ModelData.ExtraLoads(item).StageEnd >= stage Then
                    nodeName = ModelData.ExtraLoads(item).Name
                    ' Forces are assigned, not added, scaled by the current sample of this
                    ' layer's record, the same record AccumulateSoilForces reads.
                    forces(xDof(ModelData.NodeNumbers(nodeName).LocalName)) = ModelData.ExtraLoads(item).XCoordinate * SoilLayers(layer)(stepIndex)
                    forces(yDof(ModelData.NodeNumbers(nodeName).LocalName)) = ModelData.ExtraLoads(item).YCoordinate * SoilLayers(layer)(stepIndex)
                End If
            Next
        End If

    End Sub


    ''' <summary>
    ''' Gathers the solved equation values back onto nodes and liners for output. Node values go to
    ''' positions 2 * node - 1 and 2 * node, with zero for any direction without an equation. Liner
    ''' values follow the Table rows, counted with the same filter and order that built Table, and
    ''' are stored by the liner's own index.
    ''' </summary>
    Public Sub CollectNodeDisplacements(ByRef nodeDisplacements As Double(), ByRef nodeVelocities As Double(), ByRef nodeAccelerations As Double(), ByRef linerDisplacements As Double(,), ByRef linerVelocities As Double(,), ByRef linerAccelerations As Double(,), ByRef linerRotations As Double(,), ByRef linerRotationVelocities As Double(,), ByRef linerRotationAccelerations As Double(,), ByRef displacements As Double(), ByRef velocities As Double(), ByRef accelerations As Double(), ByRef nodeCount As Integer, ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer)

        Dim node As Integer
        Dim linerCount, elem As Short

        For node = 1 To nodeCount

            ' NodeNumbers maps the global node to its local number for this stage before xDof or
            ' yDof gives the equation; zero means no equation.
            If xDof(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                nodeDisplacements(2 * node - 1) = displacements(xDof(ModelData.NodeNumbers(node).LocalName))
                nodeVelocities(2 * node - 1) = velocities(xDof(ModelData.NodeNumbers(node).LocalName))
                nodeAccelerations(2 * node - 1) = accelerations(xDof(ModelData.NodeNumbers(node).LocalName))
            Else
                nodeDisplacements(2 * node - 1) = 0
                nodeVelocities(2 * node - 1) = 0
                nodeAccelerations(2 * node - 1) = 0
            End If

            If yDof(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                nodeDisplacements(2 * node) = displacements(yDof(ModelData.NodeNumbers(node).LocalName))
                nodeVelocities(2 * node) = velocities(yDof(ModelData.NodeNumbers(node).LocalName))
                nodeAccelerations(2 * node) = accelerations(yDof(ModelData.NodeNumbers(node).LocalName))
            Else
                nodeDisplacements(2 * node) = 0
                nodeVelocities(2 * node) = 0
                nodeAccelerations(2 * node) = 0
            End If

        Next

        linerCount = 0
        For elem = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(elem).Stage <= stage Then
                linerCount = linerCount + 1
                ' Table entries are not tested for zero here; a zero reads index 0, which
                ' RunTimeHistory clears at the start of each run and never updates.
                linerDisplacements(elem, 1) = displacements(SolverState.Table(linerCount, 1))
                linerDisplacements(elem, 2) = displacements(SolverState.Table(linerCount, 2))
                linerVelocities(elem, 1) = velocities(SolverState.Table(linerCount, 1))
                linerVelocities(elem, 2) = velocities(SolverState.Table(linerCount, 2))
                linerAccelerations(elem, 1) = accelerations(SolverState.Table(linerCount, 1))
                linerAccelerations(elem, 2) = accelerations(SolverState.Table(linerCount, 2))
                linerDisplacements(elem, 3) = displacements(SolverState.Table(linerCount, 4))
                linerDisplacements(elem, 4) = displacements(SolverState.Table(linerCount, 5))
                linerVelocities(elem, 3) = velocities(SolverState.Table(linerCount, 4))
                linerVelocities(elem, 4) = velocities(SolverState.Table(linerCount, 5))
                linerAccelerations(elem, 3) = accelerations(SolverState.Table(linerCount, 4))
                linerAccelerations(elem, 4) = accelerations(SolverState.Table(linerCount, 5))
                linerRotations(elem, 1) = displacements(SolverState.Table(linerCount, 3))
                linerRotations(elem, 2) = displacements(SolverState.Table(linerCount, 6))
                linerRotationVelocities(elem, 1) = velocities(SolverState.Table(linerCount, 3))
                linerRotationVelocities(elem, 2) = velocities(SolverState.Table(linerCount, 6))
                linerRotationAccelerations(elem, 1) = accelerations(SolverState.Table(linerCount, 3))
                linerRotationAccelerations(elem, 2) = accelerations(SolverState.Table(linerCount, 6))
            End If
        Next

    End Sub


    ''' <summary>
    ''' Stores one time step in the result grids of record resultIndex. MatrixList holds one grid
    ''' per record at list position resultIndex - 1: row 1 holds the time, column 0 of each later
    ''' row the node number, and each step takes six columns of x and y displacement, velocity and
    ''' acceleration. GridList does the same for liners, with a further shift per stage. Grids are
    ''' created on first use and kept across stages.
    ''' </summary>
    Public Sub RecordStageResults(ByRef nodeCount As Integer, ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef displacements As Double(), ByRef velocities As Double(), ByRef accelerations As Double(), ByRef linerDisplacements As Double(,), ByRef linerVelocities As Double(,), ByRef linerAccelerations As Double(,), ByRef linerRotations As Double(,), ByRef linerRotationVelocities As Double(,), ByRef linerRotationAccelerations As Double(,), ByRef time As Double, ByRef stepIndex As Integer, ByRef stage As Integer, ByRef resultIndex As Integer)

        Dim linerCount, idx, column, nodeIndex, rows, cols As Integer
        Dim grid(,) As Double
        Dim lastNode As Integer
        Dim gridValues(,) As Object

        If ModelData.MatrixList Is Nothing Then
            ModelData.MatrixList = New List(Of Double(,))
        End If

        If ModelData.MatrixList.Count < resultIndex Then
            ' When MonitorisedNodes is empty (upper bound 0), every node is stored in order.
            ' Otherwise only the listed nodes are stored, in that list's order.
            rows = If(UBound(SolverState.MonitorisedNodes, 1) = 0, nodeCount + 10, UBound(SolverState.MonitorisedNodes, 1) + 10)
            ' With all nodes monitored, rows becomes nodeCount + 1 after the shift, so the row
            ' bound nodeCount + 2 fits rows 3 to nodeCount + 2; cols ends at 6 * ElementStages -
            ' 7, giving a bound of 6 * ElementStages - 6. Example: 101 samples give bound 600, and
            ' step 100 writes columns 595 to 600.
            cols = 6 * ElementStages(resultIndex) + 1
            rows = rows - 9
            cols = cols - 8
            ' Grids are appended until the list reaches resultIndex; a grid that already exists is
            ' reused, not resized.
            Do While ModelData.MatrixList.Count < resultIndex
                grid = New Double(rows + 1, cols + 1) {}
                ModelData.MatrixList.Add(grid)
            Loop
        End If

        ' Step k takes columns 6k - 5 to 6k. This node block has no stage term, so a later stage
        ' overwrites the same columns of the record's grid.
        column = 6 * stepIndex - 6

        ' The time is repeated in all six columns of the step in row 1.
        ModelData.MatrixList(resultIndex - 1)(1, 1 + column) = time
        ModelData.MatrixList(resultIndex - 1)(1, 2 + column) = time
        ModelData.MatrixList(resultIndex - 1)(1, 3 + column) = time
        ModelData.MatrixList(resultIndex - 1)(1, 4 + column) = time
        ModelData.MatrixList(resultIndex - 1)(1, 5 + column) = time
        ModelData.MatrixList(resultIndex - 1)(1, 6 + column) = time

        lastNode = If(UBound(SolverState.MonitorisedNodes, 1) = 0, nodeCount, UBound(SolverState.MonitorisedNodes, 1))

        For idx = 1 To lastNode
            nodeIndex = If(UBound(SolverState.MonitorisedNodes, 1) = 0, idx, SolverState.MonitorisedNodes(idx))
            ' Row idx + 2 leaves the first rows for headers; column 0 records which node the row
            ' belongs to.
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 0) = nodeIndex
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 1 + column) = displacements(2 * nodeIndex - 1)
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 2 + column) = displacements(2 * nodeIndex)
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 3 + column) = velocities(2 * nodeIndex - 1)
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 4 + column) = velocities(2 * nodeIndex)
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 5 + column) = accelerations(2 * nodeIndex - 1)
            ModelData.MatrixList(resultIndex - 1)(idx + 2, 6 + column) = accelerations(2 * nodeIndex)
        Next

        ' Liner columns also shift by 6 * ElementStages(resultIndex) per stage, one six-column
        ' block per step, so the stages sit side by side in the grid sized below. Liner rows use
        ' the liner's own index plus 2, not the count of active liners.
        column = 6 * stepIndex - 6 + 6 * ElementStages(resultIndex) * (stage - 1)

        linerCount = 0
        For idx = 1 To UBound(ModelData.LinerElements, 1)
            If ModelData.LinerElements(idx).Stage <= stage Then

                linerCount = linerCount + 1

                If ModelData.GridList Is Nothing Then
                    ModelData.GridList = New List(Of Object(,))
                End If

                ' The liner grid is sized once per record: rows for every liner plus three, and
                ' six columns per sample per stage. Example: 101 samples and 2 stages give a
                ' column bound of 1212, and stage 2, step 100 writes columns 1201 to 1206.
                Do While ModelData.GridList.Count < resultIndex
                    If UBound(ModelData.LinerElements, 1) = 0 Then
                        gridValues = New Object(1, 5) {}
                    Else
                        gridValues = New Object(UBound(ModelData.LinerElements, 1) + 3, 6 * ElementStages(resultIndex) * UBound(ModelData.Stages, 1)) {}
                    End If
                    ModelData.GridList.Add(gridValues)
                Loop

                ModelData.GridList(resultIndex - 1)(idx + 2, 0) = idx

                ' A zero equation number in the liner's Table row stores 0 instead of the gathered
                ' value.
                If SolverState.Table(linerCount, 1) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 1 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 1 + column) = linerDisplacements(idx, 1)
                End If

                If SolverState.Table(linerCount, 2) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 2 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 2 + column) = linerDisplacements(idx, 2)
                End If

                If SolverState.Table(linerCount, 3) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 3 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 3 + column) = linerRotations(idx, 1)
                End If

                If SolverState.Table(linerCount, 4) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 4 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 4 + column) = linerDisplacements(idx, 3)
                End If

                If SolverState.Table(linerCount, 5) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 5 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 5 + column) = linerDisplacements(idx, 4)
                End If

                If SolverState.Table(linerCount, 6) = 0 Then
                    ModelData.GridList(resultIndex - 1)(idx + 2, 6 + column) = 0
                Else
                    ModelData.GridList(resultIndex - 1)(idx + 2, 6 + column) = linerRotations(idx, 2)
                End If

            End If
        Next

    End Sub


    ''' <summary>
    ''' Recovers strains and stresses from one step's displacement increment. For each element it
    ''' builds the elasticity matrix, gathers the element's increments through the steering row,
    ''' computes strain B u and stress D B u at each Gauss point and adds them to the running totals
    ''' in strains and stresses. When record is set it writes the totals, centre values and
    ''' principal values to ResultGrid2 (stresses) and ResultGrid8 (strains). In every call it
    ''' updates each element's maxima of mean shear strain and mean shear stress.
    ''' </summary>
    Public Sub UpdateStrainHistory(ByRef stageOffset As Integer, ByRef stressState As Integer, ByRef displacements As Double(), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef elementCount As Integer, ByRef steering As Integer(,), ByRef strains As Double(,,), ByRef stresses As Double(,,), ByRef stage As Integer, ByRef maxShearStrain As Double(), ByRef maxShearStress As Double(), ByRef record As Boolean)

        Dim avgShearStrain, avgShearStress As Double
        Dim xi, eta As Double
        Dim n1, n2, n3, n4 As Double
        Dim radiusFactor As Double
        Dim offset As Short
        Dim elementDisp() As Double
        Dim derivatives(,), globalDerivatives(,) As Double
        Dim elasticity(,) As Double
        Dim strainVector(), stressVector() As Double
        Dim principal(,) As Double
        Dim weights() As Double
        Dim pointStresses(,), pointStrains(,) As Double
        Dim coords(,) As Double
        Dim shape() As Double
        Dim jacobian(2, 2) As Double
        Dim inverse(2, 2) As Double
        Dim determinant As Double
        Dim idx, elem As Integer
        Dim comp As Short
        Dim components, dofCount, pointCount, nodeCount As Short
        Dim dims As Short = 2
        Dim bMatrix(,) As Double
        Dim gaussPoints(,) As Double

        ' Column offset of this stage's block: seven columns per stage for three components (the
        ' components plus four principal terms), eight for four components. Example: stressState 1
        ' at stage 3 writes from column 15. Plane strain also shifts by stageOffset.
        Select Case stressState
            Case 1
                components = 3
                offset = 7 * stage - 7
            Case 2
                components = 3
                offset = 7 * (stage + stageOffset - 1) - 7
            Case 3
                components = 4
                offset = 8 * stage - 8
        End Select

        elasticity = New Double(components, components) {}
        strainVector = New Double(components) {}
        stressVector = New Double(components) {}

        Select Case SolverState.Mode
            Case 1
                nodeCount = 3
                dofCount = 6
            Case 2
                nodeCount = 6
                dofCount = 12
            Case 3
                nodeCount = 4
                dofCount = 8
            Case 4
                nodeCount = 8
                dofCount = 16
        End Select

        shape = New Double(nodeCount) {}
        coords = New Double(nodeCount, 2) {}
        elementDisp = New Double(dofCount) {}
        derivatives = New Double(2, nodeCount) {}
        globalDerivatives = New Double(2, nodeCount) {}
        bMatrix = New Double(components, dofCount) {}

        ' The point counts per mode, 1, 3, 4 and 4, are fixed here and must match the gaussCount
        ' RunTimeHistory uses to size strains and stresses.
        Select Case SolverState.Mode
            Case 1
                pointCount = 1
                pointStresses = New Double(pointCount, components) {}
                pointStrains = New Double(pointCount, components) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, pointCount)
            Case 2
                pointCount = 3
                pointStresses = New Double(pointCount, components) {}
                pointStrains = New Double(pointCount, components) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath.SetTriangleQuadrature(gaussPoints, weights, pointCount)
            Case 3
                pointCount = 4
                pointStresses = New Double(pointCount, components) {}
                pointStrains = New Double(pointCount, components) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, pointCount)
            Case 4
                pointCount = 4
                pointStresses = New Double(pointCount, components) {}
                pointStrains = New Double(pointCount, components) {}
                gaussPoints = New Double(pointCount, 2) {}
                weights = New Double(pointCount) {}
                FiniteElementMath2.FillIntegrationPointData(gaussPoints, weights, pointCount)
        End Select

        ' principal has four rows per point: the two principal values, the angle in degrees, and a
        ' fourth measure that differs between stresses and strains.
        principal = New Double(4, pointCount) {}

        For elem = 1 To elementCount

            ' Row headers of the result tables
            If record Then
                ' Row layout: mode 1 has one row per element at (GlobalName - 1) + 2; other modes
                ' have pointCount + 1 rows per element, one per point and a last one for the
                ' centre value, each labelled with the element number and a resource-string
                ' suffix.
                Select Case SolverState.Mode
                    Case 1
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2, 0) = CStr(ModelData.LocalElements(elem).GlobalName)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2, 0) = CStr(ModelData.LocalElements(elem).GlobalName)
                    Case 2
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                    Case 3
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18720)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18720)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                    Case 4
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18720)
                        ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18697)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 1, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18702)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 2, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18739)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18720)
                        ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, 0) = ModelData.LocalElements(elem).GlobalName & ResourceStrings.GetString(18744)
                End Select
            End If

            ' Material rows 1 and 2 feed the elasticity builders; elsewhere in this module row 1
            ' seeds the Young's modulus and row 2 is passed as Poisson's ratio. These are the
            ' table values, not the equivalent-linear youngModuli.
            Select Case stressState
                Case 1
                    FiniteElementMath.FillPlaneStressMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType))
                Case 2
                    FiniteElementMath.FillPlaneStrainMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType))
                Case 3
                    FiniteElementMath.FillSolidElasticityMatrix(elasticity, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType))
            End Select

            ' A zero steering entry marks a direction without an equation, so its displacement is
            ' taken as zero.
            For idx = 1 To dofCount
                If steering(elem, idx) = 0 Then
                    elementDisp(idx) = 0
                Else
                    elementDisp(idx) = displacements(steering(elem, idx))
                End If
            Next

            For idx = 1 To nodeCount
                coords(idx, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).XCoordinate
                coords(idx, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(elem).GlobalName).Nodes(idx)).YCoordinate
            Next

            For idx = 1 To pointCount

                Select Case SolverState.Mode
                    Case 1
                        FiniteElementMath.FillLinearShapeFunctions(derivatives, shape, gaussPoints, idx)
                    Case 2
                        FiniteElementMath.FillQuadraticShapeFunctions(derivatives, shape, gaussPoints, idx)
                    Case 3
                        FiniteElementMath2.ComputeElementJacobian(derivatives, shape, gaussPoints, idx)
                    Case 4
                        FiniteElementMath.FillCubicShapeFunctions(derivatives, shape, gaussPoints, idx)
                End Select

                FiniteElementMath.MultiplyMatrices(derivatives, coords, jacobian, dims, nodeCount, dims)
                FiniteElementMath.InvertTwoByTwo(jacobian, inverse, determinant)
                FiniteElementMath.MultiplyMatrices(inverse, derivatives, globalDerivatives, dims, dims, nodeCount)
                FiniteElementMath.ZeroMatrixBlock(bMatrix, components, dofCount)

                Select Case stressState
                    Case 1
                        FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                    Case 2
                        FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                    Case 3
                        ' The same B as ComputeLayerResponse: the radial row only with AnalysisCode 1.
                        If SolverState.AnalysisCode = 1 Then
                            FiniteElementMath.AccumulateWeightedDot(bMatrix, globalDerivatives, shape, coords, radiusFactor, nodeCount)
                        Else
                            FiniteElementMath.TransposeMatrix(bMatrix, globalDerivatives, nodeCount)
                        End If
                End Select

                ' Strain is B times the element increments and stress is D times that strain; both
                ' are this step's increments.
                FemKernels.MultiplyMatrixVector(bMatrix, elementDisp, components, dofCount, strainVector)
                FemKernels.MultiplyMatrixVector(elasticity, strainVector, components, components, stressVector)

                For comp = 1 To components
                    ' The increments are added to the totals kept per component, element and
                    ' point, so the totals build up over the steps of a run.
                    pointStrains(idx, comp) = strainVector(comp) + strains(comp, ModelData.LocalElements(elem).GlobalName, idx)
                    strains(comp, ModelData.LocalElements(elem).GlobalName, idx) = pointStrains(idx, comp)
                Next

                For comp = 1 To components
                    pointStresses(idx, comp) = stressVector(comp) + stresses(comp, ModelData.LocalElements(elem).GlobalName, idx)
                    stresses(comp, ModelData.LocalElements(elem).GlobalName, idx) = pointStresses(idx, comp)
                Next

            Next

            If record Then

                For idx = 1 To components
                    For comp = 0 To pointCount - 1
                        If SolverState.Mode <> 1 Then
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + comp, idx + offset) = pointStresses(comp + 1, idx)
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + comp, idx + offset) = pointStrains(comp + 1, idx)
                        Else
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2 + comp, idx + offset) = pointStresses(comp + 1, idx)
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2 + comp, idx + offset) = pointStrains(comp + 1, idx)
                        End If
                    Next
                Next

                ' Values at the element centre
                Select Case SolverState.Mode
                    Case 2
                        ' At xi = eta = 1/3 all three weights are 1/3, so the centre value is the
                        ' mean of the three points.
                        xi = 1 / 3
                        eta = 1 / 3
                        For idx = 1 To components
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, idx + offset) = xi * pointStresses(1, idx) + eta * pointStresses(2, idx) + (1 - xi - eta) * pointStresses(3, idx)
                        Next
                        For idx = 1 To components
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 3, idx + offset) = xi * pointStrains(1, idx) + eta * pointStrains(2, idx) + (1 - xi - eta) * pointStrains(3, idx)
                        Next
                    Case 3
                        ' At xi = eta = 0 each of n1 to n4 is 0.25, so the centre value is the
                        ' mean of the four points.
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To components
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, idx + offset) = n1 * pointStresses(1, idx) + n2 * pointStresses(2, idx) + n3 * pointStresses(3, idx) + n4 * pointStresses(4, idx)
                        Next
                        For idx = 1 To components
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, idx + offset) = n1 * pointStrains(1, idx) + n2 * pointStrains(2, idx) + n3 * pointStrains(3, idx) + n4 * pointStrains(4, idx)
                        Next
                    Case 4
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To components
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, idx + offset) = n1 * pointStresses(1, idx) + n2 * pointStresses(2, idx) + n3 * pointStresses(3, idx) + n4 * pointStresses(4, idx)
                        Next
                        For idx = 1 To components
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + 4, idx + offset) = n1 * pointStrains(1, idx) + n2 * pointStrains(2, idx) + n3 * pointStrains(3, idx) + n4 * pointStrains(4, idx)
                        Next
                    Case 1
                End Select

                ' Principal stresses
                For comp = 1 To pointCount
                    ' Mohr's circle: centre (sx + sy) / 2 plus or minus radius 0.5 * sqrt((sx -
                    ' sy)^2 + 4 txy^2). Example: sx 10, sy 2 and txy 3 give 6 plus or minus 5, so
                    ' 11 and 1.
                    principal(1, comp) = (pointStresses(comp, 1) + pointStresses(comp, 2)) / 2 + 0.5 * Sqrt((pointStresses(comp, 1) - pointStresses(comp, 2)) ^ 2 + 4 * pointStresses(comp, 3) ^ 2)
                    principal(2, comp) = (pointStresses(comp, 1) + pointStresses(comp, 2)) / 2 - 0.5 * Sqrt((pointStresses(comp, 1) - pointStresses(comp, 2)) ^ 2 + 4 * pointStresses(comp, 3) ^ 2)
                    If pointStresses(comp, 1) - pointStresses(comp, 2) <> 0 Then
                        ' Principal angle in degrees, half the arctangent of 2 txy / (sx - sy),
                        ' set to 0 when the normal stresses are equal. The example above gives 0.5
                        ' * atan(0.75), about 18.43 degrees.
                        principal(3, comp) = 0.5 * Atan(2 * pointStresses(comp, 3) / (pointStresses(comp, 1) - pointStresses(comp, 2))) * 180 / 3.1415927
                    Else
                        principal(3, comp) = 0
                    End If
                    ' Equals sqrt(s1^2 - s1 s2 + s2^2) of the two principal stresses. The example
                    ' gives sqrt(144 - 33) = sqrt(111), about 10.54.
                    principal(4, comp) = Sqrt((pointStresses(comp, 1) + pointStresses(comp, 2)) ^ 2 - 3 * (pointStresses(comp, 1) * pointStresses(comp, 2) - pointStresses(comp, 3) ^ 2))
                    If SolverState.Mode <> 1 Then
                        For idx = 1 To 4
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + comp - 1, components + idx + offset) = principal(idx, comp)
                        Next
                    Else
                        For idx = 1 To 4
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2 + comp - 1, components + idx + offset) = principal(idx, comp)
                        Next
                    End If
                Next

                Select Case SolverState.Mode
                    Case 2
                        xi = 1 / 3
                        eta = 1 / 3
                        For idx = 1 To 4
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = xi * principal(idx, 1) + eta * principal(idx, 2) + (1 - xi - eta) * principal(idx, 3)
                        Next
                    Case 3
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To 4
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = n1 * principal(idx, 1) + n2 * principal(idx, 2) + n3 * principal(idx, 3) + n4 * principal(idx, 4)
                        Next
                    Case 4
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To 4
                            ModelData.ResultGrid2((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = n1 * principal(idx, 1) + n2 * principal(idx, 2) + n3 * principal(idx, 3) + n4 * principal(idx, 4)
                        Next
                    Case 1
                End Select

                ' Principal strains
                For comp = 1 To pointCount
                    principal(1, comp) = (pointStrains(comp, 1) + pointStrains(comp, 2)) / 2 + 0.5 * Sqrt((pointStrains(comp, 1) - pointStrains(comp, 2)) ^ 2 + 4 * pointStrains(comp, 3) ^ 2)
                    principal(2, comp) = (pointStrains(comp, 1) + pointStrains(comp, 2)) / 2 - 0.5 * Sqrt((pointStrains(comp, 1) - pointStrains(comp, 2)) ^ 2 + 4 * pointStrains(comp, 3) ^ 2)
                    If pointStresses(comp, 1) - pointStresses(comp, 2) <> 0 Then
                        principal(3, comp) = 0.5 * Atan(2 * pointStrains(comp, 3) / (pointStrains(comp, 1) - pointStrains(comp, 2))) * 180 / 3.1415927
                    Else
                        principal(3, comp) = 0
                    End If
                    ' For strains the fourth value is the circle's radius, half the spread between
                    ' the principal strains.
                    principal(4, comp) = 0.5 * Sqrt((pointStrains(comp, 1) - pointStrains(comp, 2)) ^ 2 + 4 * pointStrains(comp, 3) ^ 2)
                    If SolverState.Mode <> 1 Then
                        For idx = 1 To 4
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + comp - 1, components + idx + offset) = principal(idx, comp)
                        Next
                    Else
                        For idx = 1 To 4
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * pointCount + 2 + comp - 1, components + idx + offset) = principal(idx, comp)
                        Next
                    End If
                Next

                Select Case SolverState.Mode
                    Case 1
                    Case 2
                        xi = 1 / 3
                        eta = 1 / 3
                        For idx = 1 To 4
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = xi * principal(idx, 1) + eta * principal(idx, 2) + (1 - xi - eta) * principal(idx, 3)
                        Next
                    Case 3
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To 4
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = n1 * principal(idx, 1) + n2 * principal(idx, 2) + n3 * principal(idx, 3) + n4 * principal(idx, 4)
                        Next
                    Case 4
                        xi = 0
                        eta = 0
                        n1 = 0.25 * (1 - xi) * (1 - eta)
                        n2 = 0.25 * (1 + xi) * (1 - eta)
                        n3 = 0.25 * (1 + xi) * (1 + eta)
                        n4 = 0.25 * (1 - xi) * (1 + eta)
                        For idx = 1 To 4
                            ModelData.ResultGrid8((ModelData.LocalElements(elem).GlobalName - 1) * (pointCount + 1) + 2 + pointCount, components + idx + offset) = n1 * principal(idx, 1) + n2 * principal(idx, 2) + n3 * principal(idx, 3) + n4 * principal(idx, 4)
                        Next
                End Select

            End If

            ' Recomputed for every element, not only when record is set, because the shear-strain
            ' average below needs it on every step.
            For comp = 1 To pointCount
                principal(4, comp) = 0.5 * Sqrt((pointStrains(comp, 1) - pointStrains(comp, 2)) ^ 2 + 4 * pointStrains(comp, 3) ^ 2)
            Next

            ' Means over the points of the strain circle radius and of the absolute shear stress
            ' component.
            avgShearStrain = 0
            avgShearStress = 0
            For comp = 1 To pointCount
                avgShearStrain += principal(4, comp)
                avgShearStress += Abs(pointStresses(comp, 3))
            Next
            avgShearStrain /= pointCount
            avgShearStress /= pointCount

            ' maxShearStrain keeps the largest mean over the steps of the run, and
            ' InterpolateStressStrain reads it.
            If maxShearStrain(elem) <= avgShearStrain Then
                maxShearStrain(elem) = avgShearStrain
            End If

            ' maxShearStress is grown to this element if it is too short, keeping its earlier
            ' values.
            If maxShearStress Is Nothing OrElse UBound(maxShearStress, 1) < elem Then
                ReDim Preserve maxShearStress(elem)
            End If

            If maxShearStress(elem) <= avgShearStress Then
                maxShearStress(elem) = avgShearStress
            End If

        Next

    End Sub


    ''' <summary>
    ''' Adds the solved x and y values of each node, times 100, into nodeValues at 2 * node - 1 and
    ''' 2 * node; directions without an equation stay unchanged. Example: 0.012 adds 1.2.
    ''' </summary>
    Public Sub AddNodalDisplacements(ByRef nodeValues As Double(), ByRef solution As Double(), ByRef nodeCount As Integer, ByRef xDof As Integer(), ByRef yDof As Integer())

        Dim node As Integer

        For node = 1 To nodeCount
            If xDof(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                nodeValues(2 * node - 1) = nodeValues(2 * node - 1) + solution(xDof(ModelData.NodeNumbers(node).LocalName)) * 100
            End If
            If yDof(ModelData.NodeNumbers(node).LocalName) <> 0 Then
                nodeValues(2 * node) = nodeValues(2 * node) + solution(yDof(ModelData.NodeNumbers(node).LocalName)) * 100
            End If
        Next

    End Sub


    ''' <summary>
    ''' Equivalent-linear update: each element's strain times factor is looked up on its material's
    ''' curves to give a new shear modulus (ratio times GMax) and damping ratio (percent over 100).
    ''' changes receives the absolute modulus change, and youngModuli is recomputed from the modulus
    ''' as G * 2 * (1 + nu) for every element.
    ''' </summary>
    Public Sub InterpolateStressStrain(ByRef elementCount As Integer, ByRef strains As Double(), ByRef factor As Double, ByRef shearModuli As Double(), ByRef dampingRatios As Double(), ByRef youngModuli As Double(), ByRef changes As Double())

        Dim scaledStrains(elementCount) As Double
        Dim material, point, element As Short
        Dim previous As Double

        For element = 1 To elementCount
            scaledStrains(element) = strains(element) * factor
        Next

        For element = 1 To elementCount

            previous = shearModuli(element)

            ' Elements whose failure criterion equals resource string 18725 keep their modulus and
            ' damping; only their Young's modulus is recomputed below.
            If ModelData.StrengthMaterials(ModelData.Elements(element).MaterialType).FailureCriteria <> ResourceStrings.GetString(18725) Then

                material = ModelData.Elements(element).MaterialType

                ' Segments run from breakpoint 1 up to the count in column 0. A strain equal to a
                ' shared breakpoint matches two segments, and both give the same value there.
                For point = 1 To CShort(CurveStress(material, 0) - 1)
                    If scaledStrains(element) >= CurveBreakpoints(material, point) And scaledStrains(element) <= CurveBreakpoints(material, point + 1) Then
                        ' Linear interpolation. Example: breakpoints 0.001 and 0.01 with ratios
                        ' 0.9 and 0.5 and strain 0.0055 give 0.9 - 0.4 * 0.5 = 0.7; with GMax 100
                        ' the modulus is 70.
                        shearModuli(element) = CurveStress(material, point) + (CurveStress(material, point + 1) - CurveStress(material, point)) * (scaledStrains(element) - CurveBreakpoints(material, point)) / (CurveBreakpoints(material, point + 1) - CurveBreakpoints(material, point))
                        shearModuli(element) = shearModuli(element) * ModelData.Materials(ModelData.Elements(element).MaterialType).GMax
                        changes(element) = Abs(previous - shearModuli(element))
                        dampingRatios(element) = CurveStrain(material, point) + (CurveStrain(material, point + 1) - CurveStrain(material, point)) * (scaledStrains(element) - CurveBreakpoints(material, point)) / (CurveBreakpoints(material, point + 1) - CurveBreakpoints(material, point))
                        dampingRatios(element) = dampingRatios(element) / 100
                    End If
                Next

                ' Below the first breakpoint the first point's values are used, and above the last
                ' breakpoint the last point's values.
                If scaledStrains(element) < CurveBreakpoints(material, 1) Then
                    shearModuli(element) = CurveStress(material, 1)
                    shearModuli(element) = shearModuli(element) * ModelData.Materials(ModelData.Elements(element).MaterialType).GMax
                    changes(element) = Abs(previous - shearModuli(element))
                    dampingRatios(element) = CurveStrain(material, 1)
                    dampingRatios(element) = dampingRatios(element) / 100
                End If

                If scaledStrains(element) > CurveBreakpoints(material, CInt(CurveStress(material, 0))) Then
                    shearModuli(element) = CurveStress(material, CInt(CurveStress(material, 0)))
                    shearModuli(element) = shearModuli(element) * ModelData.Materials(ModelData.Elements(element).MaterialType).GMax
                    changes(element) = Abs(previous - shearModuli(element))
                    dampingRatios(element) = CurveStrain(material, CInt(CurveStress(material, 0)))
                    dampingRatios(element) = dampingRatios(element) / 100
                End If

            End If

            ' Example: G 70 and Poisson's ratio 0.25 give E = 175.
            youngModuli(element) = shearModuli(element) * 2 * (1 + ModelData.Materials(ModelData.Elements(element).MaterialType).PoissonRatio)

        Next

    End Sub


    ''' <summary>
    ''' Returns True when the Euclidean norm of correction is below limit, and returns the norm
    ''' itself through norm. Example: changes 3 and 4 give norm 5, which passes a limit of 10. The
    ''' loop runs over the bounds of correction, so solution must be at least as long.
    ''' </summary>
    Public Function CheckConvergence(ByRef correction As Double(), ByRef solution As Double(), ByRef limit As Double, ByRef norm As Double) As Boolean

        Dim index As Integer
        Dim correctionSum As Double = 0
        Dim solutionSum As Double

        solutionSum = 0
        For index = 1 To UBound(correction, 1)
            correctionSum += correction(index) ^ 2
            solutionSum += solution(index) ^ 2
        Next

        If Sqrt(correctionSum) < limit Then
            CheckConvergence = True
        Else
            CheckConvergence = False
        End If

        norm = Sqrt(correctionSum)

    End Function


    ''' <summary>
    ''' Lumps an element matrix into a global diagonal vector: each diagonal entry is added at the
    ''' equation its steering row gives. Off-diagonal entries are ignored, and a zero steering entry
    ''' adds into lumped(0). steering must have at least as many columns as matrix has rows.
    ''' </summary>
    Public Sub ApplySpringForces(ByRef lumped As Double(), ByRef matrix As Double(,), ByRef steering As Integer(,), ByRef element As Integer)

        Dim index As Short
        Dim size As Short = UBound(matrix, 1)

        For index = 1 To size
            lumped(steering(element, index)) = lumped(steering(element, index)) + matrix(index, index)
        Next

    End Sub

    ''' <summary>
    ''' result = matrix * vector for a symmetric skyline matrix laid out as InitializeElementArrays
    ''' builds it: columnHeights(j) is the address of diagonal j, and entry (i, j) with i &lt;= j
    ''' sits j - i places before it.
    ''' </summary>
    Public Sub MultiplySkyline(ByRef matrix As Double(), ByRef columnHeights As Integer(), ByRef vector As Double(), ByRef result As Double(), ByRef equationCount As Integer)

        Dim row, col As Integer

        For row = 1 To equationCount
            result(row) = 0
        Next

        ' Each stored column gives its diagonal once and each off-diagonal entry twice, once to
        ' row and once to col, which covers the lower half by symmetry. The height of column col
        ' is columnHeights(col) - columnHeights(col - 1), so columnHeights(0) must be zero.
        ' Example: column 3 with height 2 uses only entry (2, 3), at address columnHeights(3) - 1.
        For col = 1 To equationCount
            result(col) = result(col) + matrix(columnHeights(col)) * vector(col)
            For row = col - (columnHeights(col) - columnHeights(col - 1)) + 1 To col - 1
                result(row) = result(row) + matrix(columnHeights(col) - col + row) * vector(col)
                result(col) = result(col) + matrix(columnHeights(col) - col + row) * vector(row)
            Next
        Next

    End Sub


    ''' <summary>
    ''' First circular frequency of the stage, from the band stiffness and lumped mass of
    ''' RunAnalysis with the given Young's moduli, fixed nodes and springs, solved as the modal
    ''' driver does. It feeds the Rayleigh damping built from damping ratios.
    ''' </summary>
    Public Sub ComputeFrequency(ByRef gaussCount As Short, ByRef elementCount As Integer, ByRef equationCount As Integer, ByRef steering As Integer(,), ByRef xDof As Integer(), ByRef yDof As Integer(), ByRef stage As Integer, ByRef youngModuli As Double(), ByRef frequency As Double)

        Dim stiffness(,), mass(,) As Double
        Dim lumpedMass(equationCount), offDiagonal(equationCount), scale(equationCount) As Double
        Dim heights(equationCount) As Integer
        Dim bandwidth, bandPlusOne, blockWidth, status, row, col As Integer

        ' The standard form needs the lumped mass, whatever mass type the time integration uses.
        RunAnalysis(gaussCount, elementCount, equationCount, stiffness, mass, lumpedMass, heights, steering, xDof, yDof, stage, 2, bandwidth, youngModuli)
        ' FemKernels.ApplyNodalLoads takes the spring count and updates the band stiffness before
        ' it is scaled.
        FemKernels.ApplyNodalLoads(SolverState.SpringCount, stiffness, xDof, yDof)

        ' Scaling both sides by 1 / sqrt(m) turns K x = w^2 M x with a diagonal M into a standard
        ' symmetric problem. Every lumped mass must be positive. Example: m 4 gives 0.5.
        For row = 1 To equationCount
            scale(row) = 1 / Sqrt(lumpedMass(row))
        Next

        For row = 1 To equationCount
            ' Near the end fewer band columns exist: row i holds min(bandwidth + 1, equationCount
            ' - i + 1) entries. Example: 10 equations, bandwidth 3 and row 9 give 2.
            blockWidth = If(row <= equationCount - bandwidth, bandwidth + 1, equationCount - row + 1)
            For col = 1 To blockWidth
                stiffness(row, col) = stiffness(row, col) * scale(row) * scale(row + col - 1)
            Next
        Next

        bandPlusOne = bandwidth + 1
        ' BandReduce reduces the scaled band matrix to tridiagonal form, writing the diagonal into
        ' lumpedMass, reused as storage, and the off-diagonal into offDiagonal;
        ' TridiagonalEigenvalues then replaces that diagonal with the eigenvalues.
        LinearAlgebraKernels.BandReduce(stiffness, lumpedMass, offDiagonal, equationCount, bandPlusOne)
        status = 1
        LinearAlgebraKernels.TridiagonalEigenvalues(lumpedMass, offDiagonal, ConfigState.ETOL, status, equationCount, ConfigState.MAX_ITER)

        ' The eigenvalues come back in ascending order, so the first is the square of the lowest
        ' circular frequency.
        frequency = Sqrt(lumpedMass(1))
        ' Example: a lowest eigenvalue of 100 gives 10 rad/s, which the event also shows.
        DaltaBex.Solver.RslEventManager.RaiseLblOKEigenTextChanged(CStr(frequency))

    End Sub


    ''' <summary>
    ''' Seismic (AnalysisCode 8) and dynamic (AnalysisCode 10) time history with equivalent-linear iterations:
    ''' each record is run again with the shear moduli and damping ratios that its strains give,
    ''' until they settle or MAXITERATIONS_ELA runs are done.
    ''' </summary>
    Public Sub SubSeismicAnalysis_VarDamping(ByRef massType As Short)
        RunTimeHistory(massType, True)
    End Sub


    ''' <summary>
    ''' Seismic time history (AnalysisCode 9) with the materials' own Rayleigh damping (Prop rows 9 and
    ''' 10): one run per record.
    ''' </summary>
    Public Sub SubSeismicAnalysis_ConstantDamping(ByRef massType As Short)
        RunTimeHistory(massType, False)
    End Sub


    ''' <summary>
    ''' For each stage and each earthquake, integrates M a + C v + K u = F over nStep - 1 steps of
    ''' DTIM with Newmark (beta, gamma) in Wilson's theta form (theta 1 is plain Newmark). F comes
    ''' from the ground-acceleration record at the prescribed-acceleration nodes and from the
    ''' dynamic loads; springs, the penalty mass of SeismicInput 2 and the absorbent dashpots
    ''' enter K, M and C. Steps 1 to nStep - 1 of the monitored nodes go to MatrixList, the last
    ''' stresses and strains to ResultGrid2 and ResultGrid8, the final displacements to MatrixB.
    ''' </summary>
    Private Sub RunTimeHistory(ByRef massType As Short, ByVal variableDamping As Boolean)

        Dim stage, earthquake, iteration, stepIndex, lastStep, stageOffset As Integer
        Dim nodeCount, elementCount, equationCount, idx, elem As Integer
        Dim linerNode As Short
        Dim gaussCount, elementDofs, dampingSource As Short
        Dim xDof(), yDof(), steering(,), columnHeights() As Integer
        Dim stiffness(), mass(), dampingMatrix(), workspace(), effective() As Double
        Dim youngModuli(), shearModuli(), dampingRatios(), changes(), maxShearStrain(), maxShearStress() As Double
        Dim strains(,,), stresses(,,) As Double
        Dim displacements(), velocities(), accelerations(), increment(), forces(), previousForces(), rhs(), work(), product() As Double
        Dim nodeDisplacements(), nodeVelocities(), nodeAccelerations(), nodeValues() As Double
        Dim linerDisplacements(,), linerVelocities(,), linerAccelerations(,), linerRotations(,), linerRotationVelocities(,), linerRotationAccelerations(,) As Double
        Dim frequency, stepSize, thetaStep, time, norm, thetaAcceleration, newAcceleration As Double
        Dim a0, a1, a2, a3, a4, a5 As Double
        Dim finished, converged As Boolean
        ' beta and gamma are the Newmark parameters and theta the Wilson factor from Tolerance;
        ' all three are read once per call.
        Dim beta As Double = SolverState.Beta_W
        Dim gamma As Double = SolverState.Gamma_W
        Dim theta As Double = Tolerance
        Dim material As Short

        ' ResultGrid1 carries the counts that SystemAssembler.NumberStageNodes reads, as Esegui sets
        ' them for the static drivers.
        ModelData.ResultGrid1(1, 1) = SolverState.NodeCount
        ModelData.ResultGrid1(2, 1) = SolverState.ElementCount
        ModelData.ResultGrid1(3, 1) = SolverState.LSB

        ' The stress grids take one block per stage and earthquake (Counter1 to Counter4 as
        ' Solver.New sets them for these analyses), with the row layout of RunSolver.
        Select Case SolverState.Mode
            Case 1
                elementDofs = 6
                gaussCount = 1
                ' Rows per element match the UpdateStrainHistory layout: one for mode 1, four
                ' (three points and a centre) for mode 2, five for modes 3 and 4, plus two header
                ' rows.
                ModelData.ResultGrid2 = New Object(SolverState.ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(3 * SolverState.ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(SolverState.ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(3 * SolverState.ElementCount + 1, ModelData.Counter4) {}
            Case 2
                elementDofs = 12
                gaussCount = 3
                ModelData.ResultGrid2 = New Object(4 * SolverState.ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(6 * SolverState.ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(4 * SolverState.ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(6 * SolverState.ElementCount + 1, ModelData.Counter4) {}
            Case 3
                elementDofs = 8
                gaussCount = 4
                ModelData.ResultGrid2 = New Object(5 * SolverState.ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(4 * SolverState.ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(5 * SolverState.ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(4 * SolverState.ElementCount + 1, ModelData.Counter4) {}
            Case 4
                elementDofs = 16
                gaussCount = 4
                ModelData.ResultGrid2 = New Object(5 * SolverState.ElementCount + 1, ModelData.Counter1) {}
                ModelData.ResultGrid3 = New Object(8 * SolverState.ElementCount + 1, ModelData.Counter3) {}
                ModelData.ResultGrid8 = New Object(5 * SolverState.ElementCount + 1, ModelData.Counter2) {}
                ModelData.ResultGrid9 = New Object(8 * SolverState.ElementCount + 1, ModelData.Counter4) {}
        End Select

        ' steering, the equivalent-linear arrays and the node output arrays are sized once for the
        ' whole model; each stage uses the first elementCount or nodeCount entries.
        steering = New Integer(SolverState.ElementCount, elementDofs) {}
        youngModuli = New Double(SolverState.ElementCount) {}
        shearModuli = New Double(SolverState.ElementCount) {}
        dampingRatios = New Double(SolverState.ElementCount) {}
        changes = New Double(SolverState.ElementCount) {}
        nodeDisplacements = New Double(2 * SolverState.NodeCount) {}
        nodeVelocities = New Double(2 * SolverState.NodeCount) {}
        nodeAccelerations = New Double(2 * SolverState.NodeCount) {}
        nodeValues = New Double(2 * SolverState.NodeCount) {}
        ' Liner arrays are indexed by liner number: four translation columns (x and y at each end)
        ' and two rotation columns.
        linerDisplacements = New Double(UBound(ModelData.LinerElements, 1), 4) {}
        linerVelocities = New Double(UBound(ModelData.LinerElements, 1), 4) {}
        linerAccelerations = New Double(UBound(ModelData.LinerElements, 1), 4) {}
        linerRotations = New Double(UBound(ModelData.LinerElements, 1), 2) {}
        linerRotationVelocities = New Double(UBound(ModelData.LinerElements, 1), 2) {}
        linerRotationAccelerations = New Double(UBound(ModelData.LinerElements, 1), 2) {}
        ' workspace is handed to InitializeElementArrays, which does not use it, so it only needs
        ' to exist.
        workspace = New Double(0) {}

        ' Constant damping takes the Rayleigh coefficients of Prop rows 9 and 10; variable damping
        ' derives them from the damping ratios and the first frequency (DampingMethod).
        dampingSource = If(variableDamping, CShort(2), CShort(1))
        ' Variable damping runs each record up to MAXITERATIONS_ELA times, constant damping once.
        Dim maxIterations As Integer = If(variableDamping, CInt(SolverState.MAXITERATIONS_ELA), 1)

        If SolverState.Mode = 1 Or SolverState.Mode = 2 Then
            ElementShapeFunctions.BuildSegments()
        Else
            BeamGeometry.BuildSegments()
        End If

        DaltaBex.Solver.RslEventManager.RaiseProStageMinChanged(1)
        DaltaBex.Solver.RslEventManager.RaiseProStageMaxChanged(UBound(ModelData.Stages, 1))
        DaltaBex.Solver.RslEventManager.RaiseProEarthquakeMinChanged(1)
        DaltaBex.Solver.RslEventManager.RaiseProEarthquakeMaxChanged(SolverState.EarthquakeCount)
        DaltaBex.Solver.RslEventManager.RaiseProIterationMinChanged(1)
        DaltaBex.Solver.RslEventManager.RaiseProIterationMaxChanged(maxIterations)

        ' Stages run in order, each with its own numbering and equation count; results of
        ' different stages share the per-record grids.
        For stage = 1 To UBound(ModelData.Stages, 1)

            DaltaBex.Solver.RslEventManager.RaiseProStageValChanged(stage)
            DaltaBex.Solver.RslEventManager.RaiseLblStageNumberTextChanged(CStr(stage))

            ' Numbering of the stage, as the static drivers do it.
            ModelData.NodeNumbers = New DaltaBex.Strutture.NodeNum_Type(SolverState.NodeCount) {}
            SystemAssembler.NumberStageNodes(stage, nodeCount, elementCount)
            xDof = New Integer(nodeCount) {}
            yDof = New Integer(nodeCount) {}
            ' Two equations per stage node to start with; the constraint and numbering routines
            ' take equationCount by reference, and the value they leave is the soil equation count
            ' stored in Total.
            equationCount = 2 * nodeCount
            SystemAssembler.ApplyFixedConstraints(nodeCount, SolverState.FixedNodeCount, xDof, yDof, stage)
            SystemAssembler.NumberDegreesOfFreedom(nodeCount, equationCount, xDof, yDof)
            SolverState.Total = equationCount
            SystemAssembler.BuildElementDofArrays(SolverState.Total, xDof, yDof)

            ' Liner nodes of the active liners add 3 equations, or 1 when they share a soil node.
            For idx = 1 To UBound(ModelData.NodeLiners, 1)
                linerNode = CShort(ModelData.NodeLiners(idx).LocalNode)
                For elem = 1 To UBound(ModelData.LinerElements, 1)
                    If ModelData.LinerElements(elem).Stage <= stage Then
                        If linerNode = ModelData.LinerElements(elem).LNodes(1) Or linerNode = ModelData.LinerElements(elem).LNodes(2) Then
                            ' A liner node whose global node lies outside the node array, or is
                            ' not numbered at this stage, takes three equations of its own. Exit
                            ' For counts each liner node once even when two active liners share
                            ' it.
                            If ModelData.NodeLiners(idx).GlobalNode > UBound(ModelData.Nodes, 1) OrElse ModelData.NodeNumbers(ModelData.NodeLiners(idx).GlobalNode).LocalName = 0 Then
                                equationCount += 3
                            Else
                                equationCount += 1
                            End If
                            Exit For
                        End If
                    End If
                Next
            Next

            ' Every state vector has equationCount + 1 entries, index 0 included, so a zero
            ' equation number reads a valid slot.
            columnHeights = New Integer(equationCount) {}
            displacements = New Double(equationCount) {}
            velocities = New Double(equationCount) {}
            accelerations = New Double(equationCount) {}
            increment = New Double(equationCount) {}
            forces = New Double(equationCount) {}
            previousForces = New Double(equationCount) {}
            rhs = New Double(equationCount) {}
            work = New Double(equationCount) {}
            product = New Double(equationCount) {}

            For earthquake = 1 To SolverState.EarthquakeCount

                DaltaBex.Solver.RslEventManager.RaiseProEarthquakeValChanged(earthquake)
                DaltaBex.Solver.RslEventManager.RaiseLblEarthquakeValueTextChanged(CStr(earthquake))

                ' The step size and sample count are per record; time at step k is k * stepSize.
                stepSize = NodalForces(earthquake)
                lastStep = ElementStages(earthquake) - 1
                ' NodalAverages.AverageNodalForces shifts the plane-strain block by the
                ' earthquake for Heads 8 and 10 only, so the strain history does the same.
                stageOffset = If(variableDamping, earthquake, 1)

                ' Every record starts again from the materials' own stiffness and damping.
                For elem = 1 To elementCount
                    material = ModelData.Elements(ModelData.LocalElements(elem).GlobalName).MaterialType
                    youngModuli(elem) = SolverState.Matrix(1, material)
                    ' G = E / (2 (1 + nu)). Example: E 200 and nu 0.25 give 80.
                    shearModuli(elem) = youngModuli(elem) / (2 * (1 + ModelData.Materials(material).PoissonRatio))
                    dampingRatios(elem) = ModelData.Materials(material).DampingRatio
                Next

                ' Each iteration is a full run of the record from rest with the current moduli and
                ' damping ratios.
                For iteration = 1 To maxIterations

                    DaltaBex.Solver.RslEventManager.RaiseProIterationValChanged(iteration)
                    DaltaBex.Solver.RslEventManager.RaiseLblIterValueTextChanged(CStr(iteration))

                    ' The first frequency is found once per record, or at every iteration when
                    ' UpdateFrequency asks for it.
                    If variableDamping And (iteration = 1 Or SolverState.UpdateFrequency) Then
                        ' The frequency uses the current youngModuli, so with UpdateFrequency it
                        ' follows the softened moduli of each iteration. Constant damping never
                        ' computes it, since its coefficients come from the material rows.
                        ComputeFrequency(gaussCount, elementCount, equationCount, steering, xDof, yDof, stage, youngModuli, frequency)
                    End If

                    ' Rebuilds the skyline stiffness, mass and damping with the current moduli and
                    ' damping ratios; the columnHeights it leaves are the diagonal addresses every
                    ' later call uses.
                    InitializeElementArrays(dampingSource, gaussCount, elementCount, equationCount, stiffness, mass, dampingMatrix, workspace, columnHeights, steering, xDof, yDof, stage, massType, dampingRatios, frequency, youngModuli)

                    ' fm and fk add a global Rayleigh damping on top of the element one.
                    For idx = 1 To columnHeights(equationCount)
                        dampingMatrix(idx) = dampingMatrix(idx) + Damping * mass(idx) + TimeStep * stiffness(idx)
                    Next

                    ' Springs go into the stiffness, the SeismicInput 2 penalty mass into the mass
                    ' and the absorbent dashpots into the damping, all at diagonal addresses. The
                    ' global Rayleigh term above was added first, so it does not include them.
                    AccumulateNodalLoads(SolverState.SpringCount, columnHeights, stiffness, mass, dampingMatrix, xDof, yDof, stage, SolverState.PenaltyMass)
                    ' Support penalties go on the stiffness diagonal after the springs and before
                    ' the effective matrix is formed.
                    ApplySupportPenalty(SolverState.PrescribedCount, columnHeights, stiffness, xDof, yDof, stage)

                    ' Newmark constants over the step theta * DTIM; the effective stiffness is
                    ' factored once per run.
                    thetaStep = theta * stepSize
                    ' Example: beta 0.25, gamma 0.5, theta 1 and DTIM 0.01 give a0 40000, a1 200,
                    ' a2 400, a3 1, a4 1 and a5 0.
                    a0 = 1 / (beta * thetaStep ^ 2)
                    a1 = gamma / (beta * thetaStep)
                    a2 = 1 / (beta * thetaStep)
                    a3 = 1 / (2 * beta) - 1
                    a4 = gamma / beta - 1
                    a5 = thetaStep * (gamma / (2 * beta) - 1)
                    ' Effective stiffness K + a0 M + a1 C in the same skyline layout;
                    ' CholeskyFactor factors it in place, so it must be positive definite.
                    effective = New Double(columnHeights(equationCount)) {}
                    For idx = 1 To columnHeights(equationCount)
                        effective(idx) = stiffness(idx) + a0 * mass(idx) + a1 * dampingMatrix(idx)
                    Next
                    LinearAlgebraKernels.CholeskyFactor(effective, columnHeights, equationCount)

                    ' The run starts at rest; strains, stresses and their maxima restart with it.
                    For idx = 0 To equationCount
                        displacements(idx) = 0
                        velocities(idx) = 0
                        accelerations(idx) = 0
                        previousForces(idx) = 0
                    Next
                    ' Four components per point are kept whatever the stress state.
                    strains = New Double(4, SolverState.ElementCount, gaussCount) {}
                    stresses = New Double(4, SolverState.ElementCount, gaussCount) {}
                    maxShearStrain = New Double(elementCount) {}
                    maxShearStress = New Double(elementCount) {}
                    finished = False

                    DaltaBex.Solver.RslEventManager.RaiseProTimeHistoryMinChanged(1)
                    DaltaBex.Solver.RslEventManager.RaiseProTimeHistoryMaxChanged(lastStep)

                    For stepIndex = 1 To lastStep

                        time = stepIndex * stepSize
                        DaltaBex.Solver.RslEventManager.RaiseProTimeHistoryValChanged(stepIndex)
                        DaltaBex.Solver.RslEventManager.RaiseLblCyclesTextChanged(CStr(stepIndex))
                        DaltaBex.Solver.RslEventManager.RaiseLblTimeValueTextChanged(CStr(time))

                        ' Once the record has ended the model vibrates freely.
                        For idx = 0 To equationCount
                            forces(idx) = 0
                        Next
                        ' Once finished is set both load routines are skipped, so forces stay zero
                        ' for the rest of the run.
                        If Not finished Then
                            AccumulateSoilForces(stage, xDof, yDof, forces, stepIndex, SolverState.PenaltyMass, earthquake, stepSize, SolverState.MaterialBedRock, finished, time)
                            AccumulateDistributedLoads(UBound(ModelData.ExtraLoads, 1), xDof, yDof, forces, stage, stepIndex, finished, time, earthquake)
                        End If

                        ' Right-hand side: M (a0 u + a2 v + a3 a) plus C (a1 u + a4 v + a5 a) plus
                        ' the load extended to the theta point, F_prev + theta (F - F_prev). With
                        ' theta 1 the load term is the current load.
                        For idx = 1 To equationCount
                            work(idx) = a0 * displacements(idx) + a2 * velocities(idx) + a3 * accelerations(idx)
                        Next
                        MultiplySkyline(mass, columnHeights, work, rhs, equationCount)
                        For idx = 1 To equationCount
                            work(idx) = a1 * displacements(idx) + a4 * velocities(idx) + a5 * accelerations(idx)
                        Next
                        MultiplySkyline(dampingMatrix, columnHeights, work, product, equationCount)
                        For idx = 1 To equationCount
                            rhs(idx) = rhs(idx) + product(idx) + previousForces(idx) + theta * (forces(idx) - previousForces(idx))
                        Next

                        ' CholeskySolve overwrites rhs with the solution, using the factors from
                        ' above.
                        LinearAlgebraKernels.CholeskySolve(effective, rhs, columnHeights, equationCount)

                        ' rhs now holds the displacements at t + theta * DTIM. The acceleration
                        ' found there is brought back to t + DTIM, and velocity and displacement
                        ' follow from Newmark's formulas.
                        For idx = 1 To equationCount
                            thetaAcceleration = a0 * (rhs(idx) - displacements(idx)) - a2 * velocities(idx) - a3 * accelerations(idx)
                            ' With theta 1 the division leaves the acceleration found at the theta
                            ' point unchanged.
                            newAcceleration = accelerations(idx) + (thetaAcceleration - accelerations(idx)) / theta
                            ' The increment is kept apart because UpdateStrainHistory works on
                            ' increments.
                            increment(idx) = stepSize * velocities(idx) + stepSize ^ 2 * ((0.5 - beta) * accelerations(idx) + beta * newAcceleration)
                            velocities(idx) = velocities(idx) + stepSize * ((1 - gamma) * accelerations(idx) + gamma * newAcceleration)
                            accelerations(idx) = newAcceleration
                            displacements(idx) = displacements(idx) + increment(idx)
                            ' previousForces keeps this step's loads for the theta extension of
                            ' the next step.
                            previousForces(idx) = forces(idx)
                        Next

                        ' Strains and stresses build up from the increments; record is set only on
                        ' the last step, so the stress grids show the end state of the run.
                        UpdateStrainHistory(stageOffset, SolverState.Stare, increment, xDof, yDof, elementCount, steering, strains, stresses, stage, maxShearStrain, maxShearStress, stepIndex = lastStep)
                        CollectNodeDisplacements(nodeDisplacements, nodeVelocities, nodeAccelerations, linerDisplacements, linerVelocities, linerAccelerations, linerRotations, linerRotationVelocities, linerRotationAccelerations, displacements, velocities, accelerations, SolverState.NodeCount, xDof, yDof, stage)
                        ' earthquake is the result index, so each record has its own node and
                        ' liner grids.
                        RecordStageResults(SolverState.NodeCount, xDof, yDof, nodeDisplacements, nodeVelocities, nodeAccelerations, linerDisplacements, linerVelocities, linerAccelerations, linerRotations, linerRotationVelocities, linerRotationAccelerations, time, stepIndex, stage, earthquake)

                    Next

                    ' Constant damping ends after one run.
                    If Not variableDamping Then Exit For

                    ' Equivalent-linear update from the largest shear strains of this run, scaled
                    ' by ReducingFactor_ELA, and the absolute test of the modulus changes against
                    ' TOLERANCE_ELA.
                    InterpolateStressStrain(elementCount, maxShearStrain, SolverState.ReducingFactor_ELA, shearModuli, dampingRatios, youngModuli, changes)
                    ' If the limit is not met within maxIterations runs, the results of the last
                    ' run remain in the grids.
                    converged = CheckConvergence(changes, shearModuli, SolverState.TOLERANCE_ELA, norm)
                    DaltaBex.Solver.RslEventManager.RaiseLblErrorValueTextChanged(CStr(norm))
                    If converged Then Exit For

                Next

                ' Final displacements of the record, in centimetres, in its MatrixB column pair.
                FiniteElementMath.ZeroVector(nodeValues, 2 * SolverState.NodeCount)
                AddNodalDisplacements(nodeValues, displacements, SolverState.NodeCount, xDof, yDof)
                ElementSolver.BuildConnectivityTable(SolverState.NodeCount, xDof, yDof, nodeValues, earthquake)
                NodalAverages.AverageNodalForces(SolverState.Stare, SolverState.ElementCount, stage, If(variableDamping, earthquake, 0))

            Next

        Next

        ' Clears the stage label once all stages are done.
        DaltaBex.Solver.RslEventManager.RaiseLblStageNumberTextChanged("")

    End Sub

End Module
