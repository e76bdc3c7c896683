' Builds element matrices for a 2D finite element model from the shared ModelData tables. The
' quadrilateral routines invert the bilinear geometry map of an element's four corner nodes to
' find the natural coordinates (xi, eta) of two physical points. They evaluate the element's shape
' functions at those points and project a 4x4 matrix tied to the two points onto the element's
' nodal degrees of freedom as N^T * M * N. The bar routines read two end points and derive length
' and inclination. They pass these, with the material's Young's modulus and area, to
' BuildBarStiffness; the truss routine then hands that 4x4 bar matrix to ComputeElementMatrices.
Imports System.Math

Partial Module ElementShapeFunctions
    ''' <summary>
    ''' Produces an 8x8 result for a four-node element. Rows 1-2 of the interpolation matrix hold
    ''' the x and y shape weights at (x1, y1), and rows 3-4 hold those at (x2, y2). Odd columns
    ''' carry x degrees of freedom and even columns carry y, per node. Arrays are used from index 1,
    ''' and index 0 is allocated but unused. The ByRef parameters are only read.
    ''' </summary>
    Public Sub BuildQuad4Matrices(ByRef sourceMatrix As Double(,), ByRef result As Double(,), ByRef elementIndex As Integer, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        Dim shapeMatrix As Double(,) = New Double(4, 8) {}
        Dim transposed As Double(,) = Nothing
        Dim product As Double(,) = Nothing
        Dim shapeValues As Double(,) = Nothing
        Dim nodeX As Double() = Nothing
        Dim nodeY As Double() = Nothing
        Dim xi As Double
        Dim yXi As Double
        Dim yEta As Double
        Dim yCross As Double
        Dim xXi As Double
        Dim xSum As Double
        Dim xEta As Double
        Dim xCross As Double
        Dim quadA As Double
        Dim eta As Double
        Dim quadB As Double
        Dim quadC As Double
        Dim rootPlus As Double
        Dim rootMinus As Double
        ' Row 1 holds the four shape values at the first point and row 2 those at the second
        ' point.
        shapeValues = New Double(2, 4) {}
        nodeY = New Double(4) {}
        nodeY(1) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(1))).YCoordinate
        nodeY(2) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(2))).YCoordinate
        nodeY(3) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(3))).YCoordinate
        nodeY(4) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(4))).YCoordinate
        nodeX = New Double(4) {}
        nodeX(1) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(1))).XCoordinate
        nodeX(2) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(2))).XCoordinate
        nodeX(3) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(3))).XCoordinate
        nodeX(4) = (ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(4))).XCoordinate
        ' These are the coefficients of the bilinear map 4x = xSum + xi*xXi + eta*xEta +
        ' xi*eta*xCross, and the y terms below follow the same pattern. Together they reduce
        ' inverting a point to a quadratic in eta.
        xCross = nodeX(1) - nodeX(2) + nodeX(3) - nodeX(4)
        xXi = -nodeX(1) + nodeX(2) + nodeX(3) - nodeX(4)
        xSum = nodeX(1) + nodeX(2) + nodeX(3) + nodeX(4)
        xEta = -nodeX(1) - nodeX(2) + nodeX(3) + nodeX(4)
        product = New Double(8, 4) {}
        transposed = New Double(8, 4) {}
        Dim ySum As Double = nodeY(1) + nodeY(2) + nodeY(3) + nodeY(4)
        yEta = -(nodeY(1)) - nodeY(2) + nodeY(3) + nodeY(4)
        yXi = -(nodeY(1)) + nodeY(2) + nodeY(3) - nodeY(4)
        yCross = nodeY(1) - nodeY(2) + nodeY(3) - nodeY(4)
        ' quadA*eta^2 + quadB*eta + quadC = 0 comes from eliminating xi between the x and y map
        ' equations for (x1, y1). quadA depends only on the element shape, and it is zero for a
        ' parallelogram, where xCross and yCross both vanish and the equation becomes linear.
        quadA = (xCross * yEta) - yCross * xEta
        quadB = (ySum * xCross) + (xXi * yEta) - (xEta * yXi) + (4 * x1 * yCross) - (xSum * yCross) - (4 * y1 * xCross)
        quadC = (ySum * xXi) + (4 * yXi * x1) - (yXi * xSum) - (4 * y1 * xXi)
        ' Takes rootPlus when it lies in the natural range [-1, 1] and otherwise uses rootMinus as
        ' is. A negative discriminant makes Sqrt return NaN, which then flows into eta.
        If quadA <> 0 Then
            rootPlus = (-quadB + Sqrt((quadB ^ 2.0F) - 4 * quadA * quadC)) / (2 * quadA)
            rootMinus = (-quadB - Sqrt((quadB ^ 2.0F) - 4 * quadA * quadC)) / (2 * quadA)
            Dim rootChoice As Integer
            If rootPlus >= -1 And rootPlus <= 1 Then
                rootChoice = 0
            Else
                rootChoice = 1
            End If
            If rootChoice = 0 Then
                eta = rootPlus
            Else
                eta = rootMinus
            End If
        End If
        ' A quadA that is nonzero but smaller than 1e-10 passes the branch above and is then
        ' overridden here by the linear solution. Example: a unit square with nodes
        ' (0,0),(1,0),(1,1),(0,1) gives quadA = 0, quadB = 4 and quadC = 4 - 8*y1, so eta = 2*y1 -
        ' 1. For the point (0.25, 0.5), eta = 0.
        If Math.Abs(quadA) < 0.0000000001 Then
            eta = -(quadC) / quadB
        End If
        ' Once eta is known, xi follows from the x equation. Continuing the example, xi = (1 - 2)
        ' / 2 = -0.5.
        xi = (4 * x1 - (xSum + eta * xEta)) / (xXi + eta * xCross)
        ' Each bilinear shape function is 1 at its own corner and 0 at the others. For xi = -0.5
        ' and eta = 0 they give 0.375, 0.125, 0.125, 0.375, summing to 1.
        shapeValues(1, 1) = 0.25 * (1 - xi) * (1 - eta)
        shapeValues(1, 2) = 0.25 * (1 + xi) * (1 - eta)
        shapeValues(1, 3) = 0.25 * (1 + xi) * (1 + eta)
        shapeValues(1, 4) = 0.25 * (1 - xi) * (1 + eta)
        shapeMatrix(1, 1) = shapeValues(1, 1)
        shapeMatrix(1, 2) = 0
        shapeMatrix(1, 3) = shapeValues(1, 2)
        shapeMatrix(1, 4) = 0
        shapeMatrix(1, 5) = shapeValues(1, 3)
        shapeMatrix(1, 6) = 0
        shapeMatrix(1, 7) = shapeValues(1, 4)
        shapeMatrix(1, 8) = 0
        shapeMatrix(2, 1) = 0
        shapeMatrix(2, 2) = shapeValues(1, 1)
        shapeMatrix(2, 3) = 0
        shapeMatrix(2, 4) = shapeValues(1, 2)
        shapeMatrix(2, 5) = 0
        shapeMatrix(2, 6) = shapeValues(1, 3)
        shapeMatrix(2, 7) = 0
        shapeMatrix(2, 8) = shapeValues(1, 4)

        ' The same inversion is repeated for (x2, y2). The element coefficients are reused, only
        ' the point terms in quadB and quadC change, and eta and xi are overwritten.
        quadA = (xCross * yEta) - yCross * xEta
        quadB = (ySum * xCross) + (xXi * yEta) - (xEta * yXi) + (4 * x2 * yCross) - (xSum * yCross) - (4 * y2 * xCross)
        quadC = (ySum * xXi) + (4 * yXi * x2) - (yXi * xSum) - (4 * y2 * xXi)
        If quadA <> 0 Then
            rootPlus = (-quadB + Sqrt((quadB ^ 2.0F) - 4 * quadA * quadC)) / (2 * quadA)
            rootMinus = (-quadB - Sqrt((quadB ^ 2.0F) - 4 * quadA * quadC)) / (2 * quadA)
            Dim rootChoice As Integer
            If rootPlus >= -1 And rootPlus <= 1 Then
                rootChoice = 0
            Else
                rootChoice = 1
            End If
            If rootChoice = 0 Then
                eta = rootPlus
            Else
                eta = rootMinus
            End If
        End If
        If Math.Abs(quadA) < 0.0000000001 Then
            eta = -(quadC) / quadB
        End If

        xi = (4 * x2 - (xSum + eta * xEta)) / (xXi + eta * xCross)
        shapeValues(2, 1) = 0.25 * (1 - xi) * (1 - eta)
        shapeValues(2, 2) = 0.25 * (1 + xi) * (1 - eta)
        shapeValues(2, 3) = 0.25 * (1 + xi) * (1 + eta)
        shapeValues(2, 4) = 0.25 * (1 - xi) * (1 + eta)

        shapeMatrix(3, 1) = shapeValues(2, 1)
        shapeMatrix(3, 2) = 0
        shapeMatrix(3, 3) = shapeValues(2, 2)
        shapeMatrix(3, 4) = 0
        shapeMatrix(3, 5) = shapeValues(2, 3)
        shapeMatrix(3, 6) = 0
        shapeMatrix(3, 7) = shapeValues(2, 4)
        shapeMatrix(3, 8) = 0
        shapeMatrix(4, 1) = 0
        shapeMatrix(4, 2) = shapeValues(2, 1)
        shapeMatrix(4, 3) = 0
        shapeMatrix(4, 4) = shapeValues(2, 2)
        shapeMatrix(4, 5) = 0
        shapeMatrix(4, 6) = shapeValues(2, 3)
        shapeMatrix(4, 7) = 0
        shapeMatrix(4, 8) = shapeValues(2, 4)
        Dim dimA As Integer = 4
        Dim dimB As Integer = 8
        ' Transposes the 4x8 interpolation matrix into the 8x4 array, with sizes 4 and 8 passed.
        FiniteElementMath.CopyTransposedMatrix(transposed, shapeMatrix, dimA, dimB)
        dimB = 8
        dimA = 4
        Dim dimC As Integer = 4
        ' Forms product = N^T * sourceMatrix, an 8x4 result for the sizes 8, 4, 4. sourceMatrix
        ' must therefore hold a 4x4 block indexed from 1.
        FiniteElementMath.MultiplyMatrices(transposed, sourceMatrix, product, dimB, dimA, dimC)
        dimC = 8
        dimA = 4
        dimB = 8
        ' product * N gives the 8x8 projection. result is not allocated here, so it reaches
        ' MultiplyMatrices exactly as the caller passed it.
        FiniteElementMath.MultiplyMatrices(product, shapeMatrix, result, dimC, dimA, dimB)
    End Sub
    ''' <summary>
    ''' In the eight-node version, geometry is still mapped from the first four nodes only, while
    ''' interpolation uses eight quadratic serendipity functions. This gives a 4x16 N and a 16x16
    ''' result. Unlike the four-node routine, the quadratic and linear solves are exclusive
    ''' branches. eta starts at 0, and that value is kept only when quadA is NaN and neither
    ''' comparison holds.
    ''' </summary>
    Public Sub BuildQuad8Matrices(ByRef sourceMatrix As Double(,), ByRef result As Double(,), ByRef elementIndex As Integer, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        Dim shapeMatrix As Double(,) = New Double(4, 16) {}
        Dim transposed As Double(,) = Nothing
        Dim product As Double(,) = Nothing
        Dim shapeValues As Double(,) = Nothing
        Dim nodeX As Double() = Nothing
        Dim nodeY As Double() = Nothing
        Dim xi As Double
        Dim yXi As Double
        Dim yEta As Double
        Dim yCross As Double
        Dim xXi As Double
        Dim xSum As Double
        Dim xEta As Double
        Dim xCross As Double
        Dim quadA As Double
        Dim eta As Double
        Dim quadB As Double
        Dim quadC As Double
        Dim rootPlus As Double
        Dim rootMinus As Double
        shapeValues = New Double(2, 8) {}
        nodeY = New Double(4) {}
        nodeY(1) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(1)).YCoordinate
        nodeY(2) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(2)).YCoordinate
        nodeY(3) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(3)).YCoordinate
        nodeY(4) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(4)).YCoordinate
        nodeX = New Double(4) {}
        nodeX(1) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(1)).XCoordinate
        nodeX(2) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(2)).XCoordinate
        nodeX(3) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(3)).XCoordinate
        nodeX(4) = ModelData.Nodes(ModelData.Elements(elementIndex).Nodes(4)).XCoordinate
        xCross = nodeX(1) - nodeX(2) + nodeX(3) - nodeX(4)
        xXi = -nodeX(1) + nodeX(2) + nodeX(3) - nodeX(4)
        xSum = nodeX(1) + nodeX(2) + nodeX(3) + nodeX(4)
        xEta = -nodeX(1) - nodeX(2) + nodeX(3) + nodeX(4)
        product = New Double(16, 4) {}
        transposed = New Double(16, 4) {}
        Dim ySum As Double = nodeY(1) + nodeY(2) + nodeY(3) + nodeY(4)
        yEta = -nodeY(1) - nodeY(2) + nodeY(3) + nodeY(4)
        yXi = -nodeY(1) + nodeY(2) + nodeY(3) - nodeY(4)
        yCross = nodeY(1) - nodeY(2) + nodeY(3) - nodeY(4)
        quadA = xCross * yEta - yCross * xEta
        quadB = ySum * xCross + xXi * yEta - xEta * yXi + 4 * x1 * yCross - xSum * yCross - 4 * y1 * xCross
        quadC = ySum * xXi + 4 * yXi * x1 - yXi * xSum - 4 * y1 * xXi
        eta = 0
        If Math.Abs(quadA) >= 0.0000000001 Then
            rootPlus = (-quadB + Sqrt(quadB ^ 2.0F - 4 * quadA * quadC)) / (2 * quadA)
            rootMinus = (-quadB - Sqrt(quadB ^ 2.0F - 4 * quadA * quadC)) / (2 * quadA)
            Dim rootChoice As Integer
            If rootPlus >= -1 And rootPlus <= 1 Then
                rootChoice = 0
            Else
                rootChoice = 1
            End If
            If rootChoice = 0 Then
                eta = rootPlus
            Else
                eta = rootMinus
            End If
        ElseIf Math.Abs(quadA) < 0.0000000001 Then
            eta = -(quadC) / quadB
        End If
        xi = (4 * x1 - (xSum + eta * xEta)) / (xXi + eta * xCross)
        ' Corner functions 1-4 are 1 at their own corner: at xi = -1, eta = -1, shapeValues(1,1) =
        ' 0.25*2*(-2)*(-1) = 1.
        shapeValues(1, 1) = 0.25 * (1 - xi) * (eta - 1) * (1 + xi + eta)
        shapeValues(1, 2) = 0.25 * (1 + xi) * (eta - 1) * (1 - xi + eta)
        shapeValues(1, 3) = 0.25 * (1 + xi) * (eta + 1) * (-1 + xi + eta)
        shapeValues(1, 4) = 0.25 * (xi - 1) * (eta + 1) * (xi - eta + 1)
        ' Midside functions 5-8 peak at edge midpoints. Function 5 is 1 at xi = 0, eta = -1 and is
        ' zero at both ends of that edge.
        shapeValues(1, 5) = 0.5 * (1 - eta) * (1 - xi ^ 2.0F)
        shapeValues(1, 6) = 0.5 * (1 + xi) * (1 - eta ^ 2.0F)
        shapeValues(1, 7) = 0.5 * (1 + eta) * (1 - xi ^ 2.0F)
        shapeValues(1, 8) = 0.5 * (1 - xi) * (1 - eta ^ 2.0F)
        ' Only the nonzero slots are written, and the rest of shapeMatrix stays 0 from New. Row 1
        ' thus has x weights in odd columns and row 2 has y weights in even columns.
        shapeMatrix(1, 1) = shapeValues(1, 1)
        shapeMatrix(1, 3) = shapeValues(1, 2)
        shapeMatrix(1, 5) = shapeValues(1, 3)
        shapeMatrix(1, 7) = shapeValues(1, 4)
        shapeMatrix(1, 9) = shapeValues(1, 5)
        shapeMatrix(1, 11) = shapeValues(1, 6)
        shapeMatrix(1, 13) = shapeValues(1, 7)
        shapeMatrix(1, 15) = shapeValues(1, 8)
        shapeMatrix(2, 2) = shapeValues(1, 1)
        shapeMatrix(2, 4) = shapeValues(1, 2)
        shapeMatrix(2, 6) = shapeValues(1, 3)
        shapeMatrix(2, 8) = shapeValues(1, 4)
        shapeMatrix(2, 10) = shapeValues(1, 5)
        shapeMatrix(2, 12) = shapeValues(1, 6)
        shapeMatrix(2, 14) = shapeValues(1, 7)
        shapeMatrix(2, 16) = shapeValues(1, 8)
        quadA = xCross * yEta - yCross * xEta
        quadB = ySum * xCross + xXi * yEta - xEta * yXi + 4 * x2 * yCross - xSum * yCross - 4 * y2 * xCross
        quadC = ySum * xXi + 4 * yXi * x2 - yXi * xSum - 4 * y2 * xXi
        ' eta2 holds the second point's eta and starts at 0 rather than carrying the first point's
        ' value.
        Dim eta2 As Double = 0
        If Math.Abs(quadA) >= 0.0000000001 Then
            rootPlus = (-quadB + Sqrt(quadB ^ 2.0F - 4 * quadA * quadC)) / (2 * quadA)
            rootMinus = (-quadB - Sqrt(quadB ^ 2.0F - 4 * quadA * quadC)) / (2 * quadA)
            Dim rootChoice As Integer
            If rootPlus >= -1 And rootPlus <= 1 Then
                rootChoice = 0
            Else
                rootChoice = 1
            End If
            If rootChoice = 0 Then
                eta2 = rootPlus
            Else
                eta2 = rootMinus
            End If
        ElseIf Math.Abs(quadA) < 0.0000000001 Then
            eta2 = -(quadC) / quadB
        End If
        xi = (4 * x2 - (xSum + eta2 * xEta)) / (xXi + eta2 * xCross)
        shapeValues(2, 1) = 0.25 * (1 - xi) * (eta2 - 1) * (1 + xi + eta2)
        shapeValues(2, 2) = 0.25 * (1 + xi) * (eta2 - 1) * (1 - xi + eta2)
        shapeValues(2, 3) = 0.25 * (1 + xi) * (eta2 + 1) * (-1 + xi + eta2)
        shapeValues(2, 4) = 0.25 * (xi - 1) * (eta2 + 1) * (xi - eta2 + 1)
        shapeValues(2, 5) = 0.5 * (1 - eta2) * (1 - xi ^ 2.0F)
        shapeValues(2, 6) = 0.5 * (1 + xi) * (1 - eta2 ^ 2.0F)
        shapeValues(2, 7) = 0.5 * (1 + eta2) * (1 - xi ^ 2.0F)
        shapeValues(2, 8) = 0.5 * (1 - xi) * (1 - eta2 ^ 2.0F)
        shapeMatrix(3, 1) = shapeValues(2, 1)
        shapeMatrix(3, 3) = shapeValues(2, 2)
        shapeMatrix(3, 5) = shapeValues(2, 3)
        shapeMatrix(3, 7) = shapeValues(2, 4)
        shapeMatrix(3, 9) = shapeValues(2, 5)
        shapeMatrix(3, 11) = shapeValues(2, 6)
        shapeMatrix(3, 13) = shapeValues(2, 7)
        shapeMatrix(3, 15) = shapeValues(2, 8)
        shapeMatrix(4, 2) = shapeValues(2, 1)
        shapeMatrix(4, 4) = shapeValues(2, 2)
        shapeMatrix(4, 6) = shapeValues(2, 3)
        shapeMatrix(4, 8) = shapeValues(2, 4)
        shapeMatrix(4, 10) = shapeValues(2, 5)
        shapeMatrix(4, 12) = shapeValues(2, 6)
        shapeMatrix(4, 14) = shapeValues(2, 7)
        shapeMatrix(4, 16) = shapeValues(2, 8)
        Dim dimA As Integer = 4
        Dim dimB As Integer = 16
        ' Same projection as the four-node case with 16 in place of 8: N^T is 16x4, the
        ' intermediate product is 16x4 and the result is 16x16.
        FiniteElementMath.CopyTransposedMatrix(transposed, shapeMatrix, dimA, dimB)
        dimB = 16
        dimA = 4
        Dim dimC As Integer = 4
        FiniteElementMath.MultiplyMatrices(transposed, sourceMatrix, product, dimB, dimA, dimC)
        dimC = 16
        dimA = 4
        dimB = 16
        FiniteElementMath.MultiplyMatrices(product, shapeMatrix, result, dimC, dimA, dimB)
    End Sub
    ''' <summary>
    ''' Reads the two end nodes of a geosynthetic element through the shared node table. stiffness
    ''' is filled by BuildBarStiffness, using the beam material selected by the element's
    ''' MaterialType.
    ''' </summary>
    Public Sub BuildRodElement(ByRef stiffness As Double(,), ByRef elementIndex As Integer)
        Dim x1 As Double = (ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1))).XCoordinate
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim length As Double
        Dim angle As Double
        y1 = (ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(1))).YCoordinate
        x2 = (ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2))).XCoordinate
        y2 = (ModelData.Nodes(ModelData.GeosyntheticElements(elementIndex).Nodes(2))).YCoordinate
        ' Euclidean distance between the two ends, which is zero for coincident nodes.
        length = Sqrt((x2 - x1) ^ 2.0F + (y2 - y1) ^ 2.0F)
        ' Atan of the slope returns an angle in (-pi/2, pi/2), so two directions 180 degrees apart
        ' give the same angle. When x2 = x1, the Double division yields plus or minus Infinity and
        ' Atan gives plus or minus pi/2; coincident nodes give 0/0, which is NaN.
        angle = Atan((y2 - y1) / (x2 - x1))
        BuildBarStiffness(ModelData.BeamMaterials(CInt(ModelData.GeosyntheticElements(elementIndex).MaterialType)).YoungModulus, ModelData.BeamMaterials(CInt(ModelData.GeosyntheticElements(elementIndex).MaterialType)).area, length, angle, stiffness)
    End Sub
    ''' <summary>
    ''' Bolt elements store their end coordinates directly in XValues and YValues rather than as
    ''' node references.
    ''' </summary>
    Public Sub BuildTrussElement(ByRef stiffness As Double(,), ByRef elementIndex As Integer)
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim length As Double
        Dim angle As Double
        Dim localMatrix As Double(,) = New Double(4, 4) {}
        x1 = ModelData.BoltElements(elementIndex).XValues(1)
        y1 = ModelData.BoltElements(elementIndex).YValues(1)
        x2 = ModelData.BoltElements(elementIndex).XValues(2)
        y2 = ModelData.BoltElements(elementIndex).YValues(2)
        length = Sqrt((x2 - x1) ^ 2.0F + (y2 - y1) ^ 2.0F)
        angle = Atan((y2 - y1) / (x2 - x1))
        ' The 4x4 bar matrix goes into a local array instead of the caller's stiffness, because it
        ' is only an intermediate here.
        BuildBarStiffness(ModelData.BeamMaterials(CInt(ModelData.BoltElements(elementIndex).MaterialType)).YoungModulus, ModelData.BeamMaterials(CInt(ModelData.BoltElements(elementIndex).MaterialType)).area, length, angle, localMatrix)
        ' The arguments follow the same order as BuildQuad4Matrices takes them: source matrix,
        ' result, index, then the two points. Here the two points are the bolt's ends.
        ComputeElementMatrices(localMatrix, stiffness, elementIndex, x1, y1, x2, y2)
    End Sub
End Module
