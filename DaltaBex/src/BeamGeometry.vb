Friend Module BeamGeometry
    'Sub evaluates the geometry of the evaluated bolt element and builds its matrices.
    '[Input] elementMatrix(,)  -> Matrix of the evaluated element
    '[Input] elementIndex      -> Position of the evaluated element, in the global element's array
    Public Sub ComputeBeamGeometry(ByRef elementMatrix As Double(,), ByRef elementIndex As Integer)
        'X of the first node
        Dim x1 As Double
        'Y of the first node
        Dim y1 As Double
        'X of the second node
        Dim x2 As Double
        'Y of the second node
        Dim y2 As Double
        'Lenght of the element
        Dim length As Double
        'Rotation angle
        Dim angle As Double
        'Stiffness matrix of the element
        Dim stiffness As Double(,) = New Double(4, 4) {}
        x1 = ModelData.BoltElements(elementIndex).XValues(1)
        y1 = ModelData.BoltElements(elementIndex).YValues(1)
        x2 = ModelData.BoltElements(elementIndex).XValues(2)
        y2 = ModelData.BoltElements(elementIndex).YValues(2)
        length = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
        ' Atan keeps the angle between -pi/2 and pi/2. Equal x coordinates give an infinite slope
        ' and an angle of plus or minus pi/2.
        angle = Math.Atan((y2 - y1) / (x2 - x1))
        ' The stiffness is built from E, A, the length and the angle. The same node coordinates
        ' are then passed to ComputeElementMatrices, so both calls describe one element geometry.
        ElementShapeFunctions.BuildBarStiffness(ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).YoungModulus, ModelData.BeamMaterials(ModelData.BoltElements(elementIndex).MaterialType).area, length, angle, stiffness)
        ElementShapeFunctions.ComputeElementMatrices(stiffness, elementMatrix, elementIndex, x1, y1, x2, y2)
    End Sub
    ''' <summary>
    ''' Quadrilateral elements (Mode 3 and 4): the bolt segments are clipped against the four corners.
    ''' </summary>
    Public Sub BuildSegments()
        ElementShapeFunctions.BuildSegments(4)
    End Sub
End Module
