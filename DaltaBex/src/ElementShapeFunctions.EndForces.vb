Partial Friend Module ElementShapeFunctions

    'Sub calculates the axial forces at the ends of the evaluated bolt element, from the deformations of its nodes.
    '[Input] displacements(,)        -> Deformations of the element nodes, written (scaled) in the results array
    '[Input] stage                   -> Evaluated stage
    '[Input] elementIndex            -> Position of the evaluated element, in the global element's array
    '[Input] rowIndex                -> Number of the evaluated element in the forces array
    '[Input] globalDisplacements(,)  -> Deformations array of the nodes, in the global reference system
    '[Output] endForces(,)           -> Axial forces output array; the forces of this stage are added to the stored ones.
    Public Sub ComputeBeamEndForces(ByRef displacements As Double(,), ByRef stage As Integer, ByRef elementIndex As Integer, ByRef rowIndex As Integer, ByRef globalDisplacements As Double(,), ByRef endForces As Double(,))
        'Transformation matrix from the global to the local reference system
        Dim transform As Double(,) = New Double(4, 4) {}
        'Deformations evaluated in the local reference system
        Dim localDisplacements As Double(,) = New Double(4, 1) {}
        'Axial forces at the ends of the element (local reference system)
        Dim axialForces As Double() = New Double(2) {}
        'X of the first node
        Dim x1 As Double
        'Y of the first node
        Dim y1 As Double
        'X of the opposite node
        Dim x2 As Double
        'Y of the opposite node
        Dim y2 As Double
        'Lenght of the evaluated element
        Dim length As Double
        'Rotation angle
        Dim angle As Double
        ' Row rowIndex + 1 holds this element, with its number in column 0. Each stage owns four
        ' displacement columns, starting at 4 * stage - 3: stage 1 uses columns 1 to 4, stage 2
        ' uses 5 to 8.
        ModelData.ResultGrid14(rowIndex + 1, 0) = elementIndex
        ' Displacements are stored multiplied by 100. This grid is written even when the bolt has
        ' yielded.
        ModelData.ResultGrid14(rowIndex + 1, 1 + 4 * stage - 4) = displacements(1, 1) * 100
        ModelData.ResultGrid14(rowIndex + 1, 2 + 4 * stage - 4) = displacements(2, 1) * 100
        ModelData.ResultGrid14(rowIndex + 1, 3 + 4 * stage - 4) = displacements(3, 1) * 100
        ModelData.ResultGrid14(rowIndex + 1, 4 + 4 * stage - 4) = displacements(4, 1) * 100
        ' A yielded bolt gets no new force and endForces is left unchanged. Its stage columns in
        ' ResultGrid7 receive a resource text instead of numbers.
        If Not ModelData.BoltElements(elementIndex).Yielded Then
            x1 = ModelData.BoltElements(elementIndex).XValues(1)
            y1 = ModelData.BoltElements(elementIndex).YValues(1)
            x2 = ModelData.BoltElements(elementIndex).XValues(2)
            y2 = ModelData.BoltElements(elementIndex).YValues(2)
            length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            ' Atan returns an angle between -pi/2 and pi/2, so the local axis points toward
            ' increasing x whatever the node order. With equal x the double division gives plus or
            ' minus infinity, and Atan returns plus or minus pi/2.
            angle = Math.Atan((y2 - y1) / (x2 - x1))
            ' Block-diagonal rotation with one 2x2 block per node. Row 1 gives the axial
            ' displacement of node 1, u cos + v sin, and row 3 gives that of node 2. For angle 0
            ' the matrix is the identity.
            transform(1, 1) = Math.Cos(angle)
            transform(1, 2) = Math.Sin(angle)
            transform(1, 3) = 0
            transform(1, 4) = 0
            transform(2, 1) = -Math.Sin(angle)
            transform(2, 2) = Math.Cos(angle)
            transform(2, 3) = 0
            transform(2, 4) = 0
            transform(3, 1) = 0
            transform(3, 2) = 0
            transform(3, 3) = Math.Cos(angle)
            transform(3, 4) = Math.Sin(angle)
            transform(4, 1) = 0
            transform(4, 2) = 0
            transform(4, 3) = -Math.Sin(angle)
            transform(4, 4) = Math.Cos(angle)
            FiniteElementMath.MultiplyMatrices(transform, globalDisplacements, localDisplacements, 4, 4, 1)
            ' Axial force is EA / L times the difference of the axial displacements. Example: E =
            ' 200000, A = 0.01 and L = 2 give EA / L = 1000. With u1 - u3 = 0.002 this gives 2 at
            ' end 1 and -2 at end 2.
            axialForces(1) = ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
            axialForces(2) = -ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
            ' Added to the stored value, so endForces carries the total over all stages evaluated
            ' so far.
            endForces(rowIndex, 1) = endForces(rowIndex, 1) + axialForces(1)
            endForces(rowIndex, 2) = endForces(rowIndex, 2) + axialForces(2)
            ModelData.ResultGrid7(rowIndex + 1, 0) = elementIndex
            ' Two force columns per stage, starting at 2 * stage - 1, so stage 3 uses 5 and 6. End
            ' 1 is written with its sign reversed, so both columns show the same value.
            ModelData.ResultGrid7(rowIndex + 1, 1 + 2 * stage - 2) = -endForces(rowIndex, 1)
            ModelData.ResultGrid7(rowIndex + 1, 2 + 2 * stage - 2) = endForces(rowIndex, 2)
        Else
            ModelData.ResultGrid7(rowIndex + 1, 0) = elementIndex
            ModelData.ResultGrid7(rowIndex + 1, 1 + 2 * stage - 2) = ResourceStrings.GetString(18449)
            ModelData.ResultGrid7(rowIndex + 1, 2 + 2 * stage - 2) = ResourceStrings.GetString(18449)
        End If
    End Sub

    'Sub for the evaluation of the reactions at the ends of the evaluated bolt element.
    '[Input] resultMatrix(,)         -> Result matrix of the evaluated element
    '[Input] stage                   -> Evaluated stage
    '[Input] elementIndex            -> Position of the evaluated element, in the global element's array
    '[Input] rowIndex                -> Number of the evaluated element in the forces arrays
    '[Input] globalDisplacements(,)  -> Deformations array of the nodes, in the global reference system
    '[Input] previousForces(,)       -> Forces already stored for the element
    '[Output] reactions(,)           -> Reactions at the ends of the element
    Public Sub ApplyBeamReactions(ByRef resultMatrix As Double(,), ByRef stage As Integer, ByRef elementIndex As Integer, ByRef rowIndex As Integer, ByRef globalDisplacements As Double(,), ByRef previousForces As Double(,), ByRef reactions As Double(,))
        'Transformation matrix from the global to the local reference system
        Dim transform As Double(,) = New Double(4, 4) {}
        'Deformations evaluated in the local reference system
        Dim localDisplacements As Double(,) = New Double(4, 1) {}
        'Axial forces at the ends of the element (local reference system)
        Dim axialForces As Double() = New Double(2) {}
        'X of the first node
        Dim x1 As Double
        'Y of the first node
        Dim y1 As Double
        'X of the opposite node
        Dim x2 As Double
        'Y of the opposite node
        Dim y2 As Double
        'Lenght of the evaluated element
        Dim length As Double
        'Rotation angle
        Dim angle As Double
        ' Yielded bolts are skipped, and their row of reactions keeps whatever it held before.
        If Not ModelData.BoltElements(elementIndex).Yielded Then
            x1 = ModelData.BoltElements(elementIndex).XValues(1)
            y1 = ModelData.BoltElements(elementIndex).YValues(1)
            x2 = ModelData.BoltElements(elementIndex).XValues(2)
            y2 = ModelData.BoltElements(elementIndex).YValues(2)
            length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
            angle = Math.Atan((y2 - y1) / (x2 - x1))
            transform(1, 1) = Math.Cos(angle)
            transform(1, 2) = Math.Sin(angle)
            transform(1, 3) = 0
            transform(1, 4) = 0
            transform(2, 1) = -Math.Sin(angle)
            transform(2, 2) = Math.Cos(angle)
            transform(2, 3) = 0
            transform(2, 4) = 0
            transform(3, 1) = 0
            transform(3, 2) = 0
            transform(3, 3) = Math.Cos(angle)
            transform(3, 4) = Math.Sin(angle)
            transform(4, 1) = 0
            transform(4, 2) = 0
            transform(4, 3) = -Math.Sin(angle)
            transform(4, 4) = Math.Cos(angle)
            FiniteElementMath.MultiplyMatrices(transform, globalDisplacements, localDisplacements, 4, 4, 1)
            axialForces(1) = ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
            axialForces(2) = -ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
            ' Reaction is the previous force plus the new one, with end 1 sign reversed as in the
            ' result grid. Nothing is written back to previousForces.
            reactions(rowIndex, 1) = -(previousForces(rowIndex, 1) + axialForces(1))
            reactions(rowIndex, 2) = previousForces(rowIndex, 2) + axialForces(2)
        End If
    End Sub

    'Sub for the evaluation of the end forces of the beam elements active in the evaluated stage.
    '[Input] elementCount            -> Number of elements in the calculation
    '[Input] nodeResults             -> Sorted node resultants
    '[Input] stage                   -> Evaluated stage
    '[Input] rotations(,)            -> Rotations of the element nodes
    '[Input] displacements(,)        -> Displacements of the element nodes
    '[Input] solution                -> Global solution vector
    '[Output] endForces(,)           -> Element end forces; data stored in right global array positions, through "ModelData.ResultGrid11(,)" and "ModelData.ResultGrid5(,)"
    Public Sub AssembleStageElements(ByRef elementCount As Integer, ByRef nodeResults As Double(), ByRef stage As Integer, ByRef rotations As Double(,), ByRef displacements As Double(,), ByRef solution As Double(), ByRef endForces As Double(,))
        'First and second iteration variables
        Dim elementIndex As Short
        Dim dofIndex As Short
        'Transformation matrix from global to local reference system
        Dim transform As Double(,) = New Double(6, 6) {}
        'Coordinates of the element nodes
        Dim coordinates As Double(,) = New Double(2, 2) {}
        'Local stiffness matrix
        Dim stiffness As Double(,) = New Double(6, 6) {}
        'Element deformations, in the local reference system
        Dim localDisplacements As Double(,) = New Double(6, 1) {}
        'Element deformations, as scaled for the results array
        Dim scaledDisplacements As Double(,) = New Double(6, 1) {}
        'Element deformations, in the global reference system
        Dim globalDisplacements As Double(,) = New Double(6, 1) {}
        'Element end forces, in the local reference system
        Dim elementForces As Double(,) = New Double(6, 1) {}
        'Number of elements already evaluated
        Dim evaluated As Short = 0
        ' The loop bound comes from the liner array itself. CShort raises an OverflowException
        ' above 32767.
        Dim lastElement As Short = CShort(UBound(ModelData.LinerElements, 1))
        For elementIndex = 1 To lastElement
            ' Only liners placed in this stage or earlier are processed. The evaluated counter
            ' numbers them in index order, and row evaluated of SolverState.Table must belong to
            ' that same element.
            If ModelData.LinerElements(elementIndex).Stage <= stage Then
                evaluated = CShort(evaluated + 1)
                ModelData.ResultGrid11(elementIndex + 1, 0) = elementIndex
                ' A zero entry means the degree of freedom has no position in the solution vector.
                ' Its displacement is then taken as zero, and zero is written to the grid.
                If SolverState.Table(evaluated, 1) = 0 Then
                    scaledDisplacements(1, 1) = 0
                    globalDisplacements(1, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 1 + 6 * stage - 6) = 0
                Else
                    ' Degree-of-freedom order is u1, v1, rotation 1, u2, v2, rotation 2, in grid
                    ' columns 6 * stage - 5 to 6 * stage (stage 2 uses 7 to 12). Translations are
                    ' divided by 100 for scaledDisplacements, while the grid gets them unscaled.
                    scaledDisplacements(1, 1) = displacements(elementIndex, 1) / 100
                    ModelData.ResultGrid11(elementIndex + 1, 1 + 6 * stage - 6) = displacements(elementIndex, 1)
                    globalDisplacements(1, 1) = solution(SolverState.Table(evaluated, 1))
                End If
                If SolverState.Table(evaluated, 2) = 0 Then
                    scaledDisplacements(2, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 2 + 6 * stage - 6) = 0
                    globalDisplacements(2, 1) = 0
                Else
                    scaledDisplacements(2, 1) = displacements(elementIndex, 2) / 100
                    ModelData.ResultGrid11(elementIndex + 1, 2 + 6 * stage - 6) = displacements(elementIndex, 2)
                    globalDisplacements(2, 1) = solution(SolverState.Table(evaluated, 2))
                End If
                If SolverState.Table(evaluated, 3) = 0 Then
                    scaledDisplacements(3, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 3 + 6 * stage - 6) = 0
                    globalDisplacements(3, 1) = 0
                Else
                    ' Rotations enter both the scaled array and the grid without scaling.
                    scaledDisplacements(3, 1) = rotations(elementIndex, 1)
                    ModelData.ResultGrid11(elementIndex + 1, 3 + 6 * stage - 6) = rotations(elementIndex, 1)
                    globalDisplacements(3, 1) = solution(SolverState.Table(evaluated, 3))
                End If
                If SolverState.Table(evaluated, 4) = 0 Then
                    scaledDisplacements(4, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 4 + 6 * stage - 6) = 0
                    globalDisplacements(4, 1) = 0
                Else
                    scaledDisplacements(4, 1) = displacements(elementIndex, 3) / 100
                    ModelData.ResultGrid11(elementIndex + 1, 4 + 6 * stage - 6) = displacements(elementIndex, 3)
                    globalDisplacements(4, 1) = solution(SolverState.Table(evaluated, 4))
                End If
                If SolverState.Table(evaluated, 5) = 0 Then
                    scaledDisplacements(5, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 5 + 6 * stage - 6) = 0
                    globalDisplacements(5, 1) = 0
                Else
                    scaledDisplacements(5, 1) = displacements(elementIndex, 4) / 100
                    ModelData.ResultGrid11(elementIndex + 1, 5 + 6 * stage - 6) = displacements(elementIndex, 4)
                    globalDisplacements(5, 1) = solution(SolverState.Table(evaluated, 5))
                End If
                If SolverState.Table(evaluated, 6) = 0 Then
                    scaledDisplacements(6, 1) = 0
                    ModelData.ResultGrid11(elementIndex + 1, 6 + 6 * stage - 6) = 0
                    globalDisplacements(6, 1) = 0
                Else
                    scaledDisplacements(6, 1) = rotations(elementIndex, 2)
                    ModelData.ResultGrid11(elementIndex + 1, 6 + 6 * stage - 6) = rotations(elementIndex, 2)
                    globalDisplacements(6, 1) = solution(SolverState.Table(evaluated, 6))
                End If
                ' Liner node coordinates come from NodeLiners, indexed by the element's LNodes.
                coordinates(1, 1) = ModelData.NodeLiners(ModelData.LinerElements(elementIndex).LNodes(1)).XCoordinate
                coordinates(1, 2) = ModelData.NodeLiners(ModelData.LinerElements(elementIndex).LNodes(1)).YCoordinate
                coordinates(2, 1) = ModelData.NodeLiners(ModelData.LinerElements(elementIndex).LNodes(2)).XCoordinate
                coordinates(2, 2) = ModelData.NodeLiners(ModelData.LinerElements(elementIndex).LNodes(2)).YCoordinate
                ' The same coordinates feed both the rotation matrix and the stiffness matrix, so
                ' the local displacements and the local stiffness refer to one element axis.
                BuildRotationMatrix(transform, coordinates)
                FiniteElementMath.MultiplyMatrices(transform, globalDisplacements, localDisplacements, 6, 6, 1)
                _elementType = ModelData.LinerElements(elementIndex).ElementType
                FillBeamStiffness(stiffness, coordinates, ModelData.BeamMaterials(ModelData.LinerElements(elementIndex).MaterialType).YoungModulus, ModelData.BeamMaterials(ModelData.LinerElements(elementIndex).MaterialType).area, ModelData.BeamMaterials(ModelData.LinerElements(elementIndex).MaterialType).InertialMoment, ModelData.BeamMaterials(ModelData.LinerElements(elementIndex).MaterialType).ShearModulus, ModelData.BeamMaterials(ModelData.LinerElements(elementIndex).MaterialType).ShearArea)
                ' Local end forces are stiffness times local displacements, one value per degree
                ' of freedom.
                FiniteElementMath.MultiplyMatrices(stiffness, localDisplacements, elementForces, 6, 6, 1)
                For dofIndex = 1 To 6
                    ' Accumulated over stages and indexed by element number, not by the evaluated
                    ' counter.
                    endForces(elementIndex, dofIndex) = endForces(elementIndex, dofIndex) + elementForces(dofIndex, 1)
                Next
                ModelData.ResultGrid5(elementIndex + 1, 0) = elementIndex
                ' Axial force and moment change sign at the first node and shear at the second,
                ' the usual sign convention of internal forces (dM/dx = V). For a purely axial
                ' load, where the end forces are opposite, both axial columns show the same value.
                ModelData.ResultGrid5(elementIndex + 1, 1 + 6 * stage - 6) = -endForces(elementIndex, 1)
                ModelData.ResultGrid5(elementIndex + 1, 2 + 6 * stage - 6) = endForces(elementIndex, 2)
                ModelData.ResultGrid5(elementIndex + 1, 3 + 6 * stage - 6) = -endForces(elementIndex, 3)
                ModelData.ResultGrid5(elementIndex + 1, 4 + 6 * stage - 6) = endForces(elementIndex, 4)
                ModelData.ResultGrid5(elementIndex + 1, 5 + 6 * stage - 6) = -endForces(elementIndex, 5)
                ModelData.ResultGrid5(elementIndex + 1, 6 + 6 * stage - 6) = endForces(elementIndex, 6)
            End If
        Next
    End Sub

    'Sub for plain frame-truss array forces evaluation. The evaluation concerns the truss elements.
    '[Idea] Position a truss element inside a frames' sum array, given its axial force
    '[Input] elementCount    -> Numbers of truss elements
    '[Input] nodeResults     -> Sorted node resultants
    '[Input] stage           -> Evaluated stage
    '[Input] solution        -> Global solution vector
    '[Output] endForces(,)   -> Axial forces of the elements; data stored in right global array positions, through "ModelData.ResultGrid13(,)" and "ModelData.ResultGrid6(,)"
    Public Sub AssembleBarStage(ByRef elementCount As Integer, ByRef nodeResults As Double(), ByRef stage As Integer, ByRef solution As Double(), ByRef endForces As Double(,))
        'First and second iteration variables
        Dim elementIndex As Short
        'Transformation matrix from global to local reference system
        Dim transform As Double(,) = New Double(4, 4) {}
        'Element deformations, in the local reference system
        Dim localDisplacements As Double(,) = New Double(4, 1) {}
        'Element deformations, as scaled for the results array
        Dim scaledDisplacements As Double(,) = New Double(4, 1) {}
        'Element deformations, in the global reference system
        Dim globalDisplacements As Double(,) = New Double(4, 1) {}
        'Element axial forces, in the element's reference system
        Dim axialForces As Double() = New Double(2) {}
        'X of the first node of the element
        Dim x1 As Double
        'Y of the first node of the element
        Dim y1 As Double
        'X of the second node of the element
        Dim x2 As Double
        'Y of the second node of the element
        Dim y2 As Double
        'Lenght of the element
        Dim length As Double
        'Rotation angle
        Dim angle As Double
        'Number of elements already evaluated
        Dim evaluated As Short = 0
        ' The loop bound is elementCount cast to Short, and values above 32767 raise an
        ' OverflowException.
        Dim lastElement As Short = CShort(elementCount)
        For elementIndex = 1 To lastElement
            ' The evaluated counter includes yielded elements that are active in this stage, and
            ' it selects the row of SolverState.Lookup.
            If ModelData.GeosyntheticElements(elementIndex).Stage <= stage Then
                evaluated = CShort(evaluated + 1)
                ModelData.ResultGrid13(elementIndex + 1, 0) = elementIndex
                ' A zero entry means no position in the solution vector, so the displacement and
                ' the grid value are set to zero.
                If SolverState.Lookup(evaluated, 1) = 0 Then
                    scaledDisplacements(1, 1) = 0
                    ModelData.ResultGrid13(elementIndex + 1, 1 + 4 * stage - 4) = 0
                    globalDisplacements(1, 1) = 0
                Else
                    ' The x and y displacements of node n sit at nodeResults(2n - 1) and
                    ' nodeResults(2n), so node 5 uses entries 9 and 10. The grid gets them
                    ' unscaled, and scaledDisplacements gets them divided by 100.
                    scaledDisplacements(1, 1) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(1) - 1) / 100
                    ModelData.ResultGrid13(elementIndex + 1, 1 + 4 * stage - 4) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(1) - 1)
                    globalDisplacements(1, 1) = solution(SolverState.Lookup(evaluated, 1))
                End If
                If SolverState.Lookup(evaluated, 2) = 0 Then
                    scaledDisplacements(2, 1) = 0
                    ModelData.ResultGrid13(elementIndex + 1, 2 + 4 * stage - 4) = 0
                    globalDisplacements(2, 1) = 0
                Else
                    scaledDisplacements(2, 1) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(1)) / 100
                    ModelData.ResultGrid13(elementIndex + 1, 2 + 4 * stage - 4) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(1))
                    globalDisplacements(2, 1) = solution(SolverState.Lookup(evaluated, 2))
                End If
                If SolverState.Lookup(evaluated, 3) = 0 Then
                    scaledDisplacements(3, 1) = 0
                    ModelData.ResultGrid13(elementIndex + 1, 3 + 4 * stage - 4) = 0
                    globalDisplacements(3, 1) = 0
                Else
                    scaledDisplacements(3, 1) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(2) - 1) / 100
                    ModelData.ResultGrid13(elementIndex + 1, 3 + 4 * stage - 4) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(2) - 1)
                    globalDisplacements(3, 1) = solution(SolverState.Lookup(evaluated, 3))
                End If
                If SolverState.Lookup(evaluated, 4) = 0 Then
                    scaledDisplacements(4, 1) = 0
                    ModelData.ResultGrid13(elementIndex + 1, 4 + 4 * stage - 4) = 0
                    globalDisplacements(4, 1) = 0
                Else
                    scaledDisplacements(4, 1) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(2)) / 100
                    ModelData.ResultGrid13(elementIndex + 1, 4 + 4 * stage - 4) = nodeResults(2 * ModelData.GeosyntheticElements(elementIndex).Nodes(2))
                    globalDisplacements(4, 1) = solution(SolverState.Lookup(evaluated, 4))
                End If
                x1 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1)).XCoordinate
                y1 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1)).YCoordinate
                x2 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2)).XCoordinate
                y2 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2)).YCoordinate
                length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                ' Atan keeps the angle between -pi/2 and pi/2. Equal x coordinates give an
                ' infinite slope and an angle of plus or minus pi/2.
                angle = Math.Atan((y2 - y1) / (x2 - x1))
                transform(1, 1) = Math.Cos(angle)
                transform(1, 2) = Math.Sin(angle)
                transform(1, 3) = 0
                transform(1, 4) = 0
                transform(2, 1) = -Math.Sin(angle)
                transform(2, 2) = Math.Cos(angle)
                transform(2, 3) = 0
                transform(2, 4) = 0
                transform(3, 1) = 0
                transform(3, 2) = 0
                transform(3, 3) = Math.Cos(angle)
                transform(3, 4) = Math.Sin(angle)
                transform(4, 1) = 0
                transform(4, 2) = 0
                transform(4, 3) = -Math.Sin(angle)
                transform(4, 4) = Math.Cos(angle)
                FiniteElementMath.MultiplyMatrices(transform, globalDisplacements, localDisplacements, 4, 4, 1)
                ' Both ends receive the same value, EA / L * (u1 - u3). The grid then shows the
                ' first value with its sign reversed. Example: EA / L = 1000 and u1 - u3 = 0.002
                ' give 2 at both ends, shown as -2 and 2.
                axialForces(1) = ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
                axialForces(2) = ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
                ' Forces are accumulated for yielded elements too; only the grid output differs
                ' for them.
                endForces(elementIndex, 1) = endForces(elementIndex, 1) + axialForces(1)
                endForces(elementIndex, 2) = endForces(elementIndex, 2) + axialForces(2)
                ' Yielded elements get a resource text in both force columns instead of the
                ' accumulated numbers.
                If Not ModelData.GeosyntheticElements(elementIndex).Yielded Then
                    ModelData.ResultGrid6(elementIndex + 1, 0) = elementIndex
                    ModelData.ResultGrid6(elementIndex + 1, 1 + 2 * stage - 2) = -endForces(elementIndex, 1)
                    ModelData.ResultGrid6(elementIndex + 1, 2 + 2 * stage - 2) = endForces(elementIndex, 2)
                Else
                    ModelData.ResultGrid6(elementIndex + 1, 0) = elementIndex
                    ModelData.ResultGrid6(elementIndex + 1, 1 + 2 * stage - 2) = ResourceStrings.GetString(18932)
                    ModelData.ResultGrid6(elementIndex + 1, 2 + 2 * stage - 2) = ResourceStrings.GetString(18932)
                End If
            End If
        Next
    End Sub

    'Sub for plain frame-truss array forces evaluation. The evaluation concerns the truss elements not yet yielded.
    '[Idea] Evaluate the axial force of a truss element from the global solution. Non-linear version
    '[Input] elementCount     -> Numbers of truss elements
    '[Input] stage            -> Evaluated stage
    '[Input] solution         -> Global solution vector
    '[Input] previousForces   -> Axial forces already stored for the elements
    '[Output] endForces       -> Axial forces of the elements, in the element's reference system
    Public Sub AssembleYieldedElements(ByRef elementCount As Integer, ByRef stage As Integer, ByRef solution As Double(), ByRef previousForces As Double(,), ByRef endForces As Double(,))
        'First and second iteration variables
        Dim elementIndex As Short
        'Transformation matrix from global to local reference system
        Dim transform As Double(,) = New Double(4, 4) {}
        'Element deformations, in the local reference system
        Dim localDisplacements As Double(,) = New Double(4, 1) {}
        'Element deformations, in the global reference system
        Dim globalDisplacements As Double(,) = New Double(4, 1) {}
        'Element axial forces, in the element's reference system
        Dim axialForces As Double() = New Double(2) {}
        'Number of elements already evaluated
        Dim evaluated As Short = 0
        'X of the first node of the element
        Dim x1 As Double
        'Y of the first node of the element
        Dim y1 As Double
        'X of the second node of the element
        Dim x2 As Double
        'Y of the second node of the element
        Dim y2 As Double
        'Lenght of the element
        Dim length As Double
        'Rotation angle
        Dim angle As Double
        Dim lastElement As Short = CShort(elementCount)
        For elementIndex = 1 To lastElement
            ' Every active element is counted, yielded or not, as the rows of SolverState.Lookup
            ' are; only the non-yielded ones are evaluated.
            If ModelData.GeosyntheticElements(elementIndex).Stage <= stage Then evaluated = CShort(evaluated + 1)
            If ModelData.GeosyntheticElements(elementIndex).Stage <= stage And Not ModelData.GeosyntheticElements(elementIndex).Yielded Then
                If SolverState.Lookup(evaluated, 1) = 0 Then
                    globalDisplacements(1, 1) = 0
                Else
                    globalDisplacements(1, 1) = solution(SolverState.Lookup(evaluated, 1))
                End If
                If SolverState.Lookup(evaluated, 2) = 0 Then
                    globalDisplacements(2, 1) = 0
                Else
                    globalDisplacements(2, 1) = solution(SolverState.Lookup(evaluated, 2))
                End If
                If SolverState.Lookup(evaluated, 3) = 0 Then
                    globalDisplacements(3, 1) = 0
                Else
                    globalDisplacements(3, 1) = solution(SolverState.Lookup(evaluated, 3))
                End If
                If SolverState.Lookup(evaluated, 4) = 0 Then
                    globalDisplacements(4, 1) = 0
                Else
                    globalDisplacements(4, 1) = solution(SolverState.Lookup(evaluated, 4))
                End If
                x1 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1)).XCoordinate
                y1 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1)).YCoordinate
                x2 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2)).XCoordinate
                y2 = ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2)).YCoordinate
                length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
                ' A vertical element gets an angle close to pi/2, so cos is near zero and sin near
                ' one, and no division by a zero x difference takes place.
                If x2 - x1 = 0 Then
                    angle = 1.57079635
                Else
                    angle = Math.Atan((y2 - y1) / (x2 - x1))
                End If
                transform(1, 1) = Math.Cos(angle)
                transform(1, 2) = Math.Sin(angle)
                transform(1, 3) = 0
                transform(1, 4) = 0
                transform(2, 1) = -Math.Sin(angle)
                transform(2, 2) = Math.Cos(angle)
                transform(2, 3) = 0
                transform(2, 4) = 0
                transform(3, 1) = 0
                transform(3, 2) = 0
                transform(3, 3) = Math.Cos(angle)
                transform(3, 4) = Math.Sin(angle)
                transform(4, 1) = 0
                transform(4, 2) = 0
                transform(4, 3) = -Math.Sin(angle)
                transform(4, 4) = Math.Cos(angle)
                FiniteElementMath.MultiplyMatrices(transform, globalDisplacements, localDisplacements, 4, 4, 1)
                axialForces(1) = ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
                axialForces(2) = ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).YoungModulus * ModelData.BeamMaterials(ModelData.GeosyntheticElements(elementIndex).MaterialType).area / length * (localDisplacements(1, 1) - localDisplacements(3, 1))
                ' endForces is overwritten here, not accumulated: it holds the previous force plus
                ' the new one, with end 1 sign reversed. Rows of skipped elements keep what they
                ' held.
                endForces(elementIndex, 1) = -(previousForces(elementIndex, 1) + axialForces(1))
                endForces(elementIndex, 2) = previousForces(elementIndex, 2) + axialForces(2)
            End If
        Next
    End Sub
End Module
