Imports DaltaBex.Strutture

Friend Module ElementShapeFunctions

    Public Segments As BoltSegments()

    Public Sub UpdateSegmentLoads(ByRef displacements As Double(,), ByRef stage As Integer, ByRef segmentIndex As Integer, ByRef elementNumber As Integer, ByRef elementDisplacements As Double(,), ByRef segmentForces As Double(,))
        Dim rotation As Double(,)
        Dim localDisplacements As Double(,)
        Dim angle As Double
        Dim initialLength As Double
        Dim deformedLength As Double
        Dim forceIncrement As Double()
        ' Segments whose install stage is later than the current stage get no row at all for this
        ' stage.
        If Segments(segmentIndex).Stage <= stage Then
            ModelData.ResultGrid12(segmentIndex + 1, 0) = segmentIndex
            ' Each stage owns six columns starting at 6*(stage-1)+1. For example, stage 2 writes
            ' displacements to columns 7, 8, 10 and 11. Columns 3 and 6 of each block are never
            ' written here. Values are scaled by 100.
            ModelData.ResultGrid12(segmentIndex + 1, 1 + 6 * stage - 6) = displacements(1, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 2 + 6 * stage - 6) = displacements(2, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 4 + 6 * stage - 6) = displacements(3, 1) * 100
            ModelData.ResultGrid12(segmentIndex + 1, 5 + 6 * stage - 6) = displacements(4, 1) * 100
            initialLength = Math.Sqrt((Segments(segmentIndex).X2Coordinate - Segments(segmentIndex).X1) ^ 2 + (Segments(segmentIndex).Y2Coordinate - Segments(segmentIndex).Y1) ^ 2)
            deformedLength = Math.Sqrt((Segments(segmentIndex).X2Coordinate + displacements(3, 1) - Segments(segmentIndex).X1 - displacements(1, 1)) ^ 2 + (Segments(segmentIndex).Y2Coordinate + displacements(4, 1) - Segments(segmentIndex).Y1 - displacements(2, 1)) ^ 2)
            ' The matrix is sized 5x5 so that indices 1 to 4 can be used. Row and column 0 stay
            ' zero.
            rotation = New Double(4, 4) {}
            angle = Segments(segmentIndex).Beta
            rotation(1, 1) = Math.Cos(angle)
            rotation(1, 2) = Math.Sin(angle)
            rotation(1, 3) = 0
            rotation(1, 4) = 0
            rotation(2, 1) = -Math.Sin(angle)
            rotation(2, 2) = Math.Cos(angle)
            rotation(2, 3) = 0
            rotation(2, 4) = 0
            rotation(3, 1) = 0
            rotation(3, 2) = 0
            rotation(3, 3) = Math.Cos(angle)
            rotation(3, 4) = Math.Sin(angle)
            rotation(4, 1) = 0
            rotation(4, 2) = 0
            rotation(4, 3) = -Math.Sin(angle)
            rotation(4, 4) = Math.Cos(angle)
            ' The new array starts at zero before the product is written into it.
            localDisplacements = New Double(4, 1) {}
            FiniteElementMath.MultiplyMatrices(rotation, elementDisplacements, localDisplacements, 4, 4, 1)
            If Not Segments(segmentIndex).Yielded Then
                forceIncrement = New Double(2) {}
                ' Both ends receive the same axial increment EA/lung*(u1-u3). lung must be
                ' nonzero.
                forceIncrement(1) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
                forceIncrement(2) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
                ' Forces accumulate across calls, so calling this twice in one step double-counts
                ' the increment.
                segmentForces(segmentIndex, 1) = segmentForces(segmentIndex, 1) + forceIncrement(1)
                segmentForces(segmentIndex, 2) = segmentForces(segmentIndex, 2) + forceIncrement(2)
                ModelData.ResultGrid4(segmentIndex + 1, 0) = segmentIndex
                ' The sign comes from the change in geometric length, not from the sign of the
                ' accumulated force. Elongation, including no change, stores end 1 negative and
                ' end 2 positive. Shortening reverses both.
                If deformedLength >= initialLength Then
                    ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = -Math.Abs(segmentForces(segmentIndex, 1))
                    ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = Math.Abs(segmentForces(segmentIndex, 2))
                Else
                    ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = Math.Abs(segmentForces(segmentIndex, 1))
                    ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = -Math.Abs(segmentForces(segmentIndex, 2))
                End If
            Else
                ModelData.ResultGrid4(segmentIndex + 1, 0) = segmentIndex
                ' Yielded segments keep their last force. Their cells are blanked instead.
                ModelData.ResultGrid4(segmentIndex + 1, 1 + 6 * stage - 6) = ""
                ModelData.ResultGrid4(segmentIndex + 1, 4 + 6 * stage - 6) = ""
            End If
        End If
    End Sub

    Public Sub ComputeSegmentResiduals(ByRef displacements As Double(,), ByRef stage As Integer, ByRef segmentIndex As Integer, ByRef elementNumber As Integer, ByRef elementDisplacements As Double(,), ByRef segmentForces As Double(,), ByRef residualForces As Double(,))
        Dim localDisplacements As Double(,)
        Dim angle As Double
        Dim forceIncrement As Double()
        ' Yielded segments get no residual, so their entries keep whatever was there before.
        If Segments(segmentIndex).Stage <= stage And Not Segments(segmentIndex).Yielded Then
            Dim rotation As Double(,) = New Double(4, 4) {}
            angle = Segments(segmentIndex).Beta
            rotation(1, 1) = Math.Cos(angle)
            rotation(1, 2) = Math.Sin(angle)
            rotation(1, 3) = 0
            rotation(1, 4) = 0
            rotation(2, 1) = -Math.Sin(angle)
            rotation(2, 2) = Math.Cos(angle)
            rotation(2, 3) = 0
            rotation(2, 4) = 0
            rotation(3, 1) = 0
            rotation(3, 2) = 0
            rotation(3, 3) = Math.Cos(angle)
            rotation(3, 4) = Math.Sin(angle)
            rotation(4, 1) = 0
            rotation(4, 2) = 0
            rotation(4, 3) = -Math.Sin(angle)
            rotation(4, 4) = Math.Cos(angle)
            localDisplacements = New Double(4, 1) {}
            FiniteElementMath.MultiplyMatrices(rotation, elementDisplacements, localDisplacements, 4, 4, 1)
            forceIncrement = New Double(2) {}
            forceIncrement(1) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
            forceIncrement(2) = Segments(segmentIndex).YoungModulus * Segments(segmentIndex).area / Segments(segmentIndex).lung * (localDisplacements(1, 1) - localDisplacements(3, 1))
            ' Only the end 1 residual is negated. segmentForces itself is left unchanged here.
            residualForces(segmentIndex, 1) = -(segmentForces(segmentIndex, 1) + forceIncrement(1))
            residualForces(segmentIndex, 2) = segmentForces(segmentIndex, 2) + forceIncrement(2)
        End If
    End Sub

    ''' <summary>
    ''' Clears the module's own state: the bolt segments and the liner element type.
    ''' </summary>
    Public Sub ResetState()
        Segments = Nothing
        _elementType = Nothing
    End Sub

    ''' <summary>
    ''' Stiffness of a two-node axial bar in global axes (u1, v1, u2, v2): k = E*A/L, with c and s
    ''' the cosine and sine of the bar angle. All 16 entries are written.
    ''' </summary>
    Public Sub BuildBarStiffness(ByRef youngModulus As Double, ByRef area As Double, ByRef length As Double, ByRef angle As Double, ByRef stiffness As Double(,))
        Dim k As Double = youngModulus * area / length
        Dim direction As Double() = {0, Math.Cos(angle), Math.Sin(angle), -Math.Cos(angle), -Math.Sin(angle)}
        Dim row, col As Integer
        For row = 1 To 4
            For col = 1 To 4
                stiffness(row, col) = k * direction(row) * direction(col)
            Next
        Next
    End Sub

    Public Sub BuildSegments()
        ReDim Segments(0)
    End Sub

    Public Sub AssembleElements(ByRef element As Integer, ByRef matrix As Double(,), ByRef stage As Integer)
        Array.Clear(matrix, 0, matrix.Length)
    End Sub

End Module
