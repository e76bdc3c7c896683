' Builds the 6×6 global stiffness matrix of a two-node plane frame element, with three degrees of
' freedom per node (axial, transverse, rotation) held at indices 1 to 6. BuildElementMatrix
' gathers the node coordinates, element type and section properties from ModelData and stores the
' type in a module field. It then fills the local matrix and rotates it to global axes.
' FillBeamStiffness reads that field, so calling it directly uses whatever type the last
' BuildElementMatrix call stored. The rotation step forms T, transposes it and replaces kls with T
' transposed times k times T.
Partial Friend Module ElementShapeFunctions
    ''' <summary>
    ''' BuildElementMatrix writes this and FillBeamStiffness reads it to choose its bending terms;
    ''' nothing resets it between calls.
    ''' </summary>
    Private _elementType As String

    ''' <summary>
    ''' Given the index PK of the element computes its Stiffness Matrix [kls]
    ''' </summary>
    ''' <param name="PK">Index of the element</param>
    ''' <param name="kls">Stiffness Matrix of the Element</param>
    Public Sub BuildElementMatrix(ByRef PK As Integer, ByRef kls As Double(,))
        ' Row 1 holds the first node's X and Y, and row 2 holds the second node's; index 0 is
        ' never used.
        Dim c(2, 2) As Double
        Dim klsLocal(6, 6) As Double
        ' Recovering of the indipendent structural typology coefficients
        c(1, 1) = ModelData.NodeLiners(ModelData.LinerElements(PK).LNodes(1)).XCoordinate
        c(1, 2) = ModelData.NodeLiners(ModelData.LinerElements(PK).LNodes(1)).YCoordinate
        c(2, 1) = ModelData.NodeLiners(ModelData.LinerElements(PK).LNodes(2)).XCoordinate
        c(2, 2) = ModelData.NodeLiners(ModelData.LinerElements(PK).LNodes(2)).YCoordinate
        _elementType = ModelData.LinerElements(PK).ElementType
        '*************************************************************
        ' Computing of the stiffness matrix [kls] local coordinates
        '*************************************************************
        FillBeamStiffness(kls, c, ModelData.BeamMaterials(ModelData.LinerElements(PK).MaterialType).YoungModulus, ModelData.BeamMaterials(ModelData.LinerElements(PK).MaterialType).area, ModelData.BeamMaterials(ModelData.LinerElements(PK).MaterialType).InertialMoment, ModelData.BeamMaterials(ModelData.LinerElements(PK).MaterialType).ShearModulus, ModelData.BeamMaterials(ModelData.LinerElements(PK).MaterialType).ShearArea)
        ' On entry kls holds the local stiffness and on exit it holds the global one, so this call
        ' must come after FillBeamStiffness.
        AssembleTransformed(kls, c)
    End Sub

    Public Sub FillBeamStiffness(ByRef kls As Double(,), ByRef coordinates As Double(,), ByRef youngModulus As Double, ByRef area As Double, ByRef inertialMoment As Double, ByRef shearModulus As Double, ByRef shearArea As Double)
        Dim r, Tq, Tm, Tr, i, k, m, n, phi As Double
        Dim j As String
        i = coordinates(1, 1)
        k = coordinates(1, 2)
        m = coordinates(2, 1)
        ' Member length between the two nodes. Coincident nodes give zero length, and the Double
        ' divisions below then yield infinite or NaN terms rather than an error.
        r = Math.Sqrt((coordinates(2, 2) - k) ^ 2 + (m - i) ^ 2)
        Tq = youngModulus * area / r
        j = _elementType
        ' A type string that matches neither case leaves Tr, Tm and n at zero.
        Select Case j
            Case "COLUMN", "BEAM"
                ' Example with L = 2 and EI = 8: Tr = 96/8 = 12, n = 48/4 = 12 and Tm = 4, so
                ' later kls(3,3) = 16 and kls(3,6) = 8.
                Tr = 12 * youngModulus * inertialMoment / (r ^ 3)
                Tm = youngModulus * inertialMoment / r
                n = 6 * youngModulus * inertialMoment / (r ^ 2)
            Case "TIMO_BEAM", "TIMO_COLUMN"
                ' As G*As grows, phi tends to zero and these terms reduce to the Euler-Bernoulli
                ' ones. With EI = 8, L = 2 and G*As = 48, phi = 96/192 = 0.5 and Tm = 8/3.
                phi = 12 * youngModulus * inertialMoment / (shearModulus * shearArea * r ^ 2)
                Tr = 12 * youngModulus * inertialMoment / (r ^ 3 * (1 + phi))
                Tm = youngModulus * inertialMoment / (r * (1 + phi))
                n = 6 * youngModulus * inertialMoment / (r ^ 2 * (1 + phi))
        End Select
        '*************************************************************
        ' Defining of the stiffness matrix [kls] local coordinates
        '*************************************************************
        kls(1, 1) = Tq
        ' Indices 1 to 3 are node 1 and 4 to 6 are node 2. Each off-diagonal entry is copied to
        ' its mirror, so the finished matrix is symmetric.
        kls(4, 4) = kls(1, 1)
        kls(1, 2) = 0
        kls(2, 1) = kls(1, 2)
        kls(4, 5) = kls(1, 2)
        kls(5, 4) = kls(4, 5)
        kls(1, 3) = 0
        kls(3, 1) = kls(1, 3)
        kls(1, 6) = kls(1, 3)
        kls(6, 1) = kls(1, 6)
        '*************************************************************
        kls(3, 4) = 0
        kls(4, 3) = kls(3, 4)
        kls(4, 6) = kls(3, 4)
        kls(6, 4) = kls(4, 6)
        ' The axial coupling is -EA/L, so equal axial displacements at both ends produce no force.
        kls(1, 4) = -kls(1, 1) 'MODIFIED TO THE STANDARD ONE
        kls(4, 1) = kls(1, 4)
        kls(1, 5) = 0
        kls(5, 1) = kls(1, 5)
        kls(2, 4) = kls(1, 5)
        kls(4, 2) = kls(2, 4)
        '*************************************************************
        kls(2, 2) = Tr
        kls(5, 5) = kls(2, 2)
        kls(2, 5) = -kls(2, 2)
        kls(5, 2) = kls(2, 5)
        kls(2, 3) = n
        kls(3, 2) = kls(2, 3)
        kls(2, 6) = kls(2, 3)
        kls(6, 2) = kls(2, 6)
        '*************************************************************
        Select Case _elementType
            Case "COLUMN", "BEAM"
                kls(3, 3) = 4 * Tm
                kls(3, 6) = 2 * Tm
            Case "TIMO_BEAM", "TIMO_COLUMN"
                ' With phi = 0.5 and Tm = 8/3: kls(3,3) = 4.5 * 8/3 = 12 and kls(3,6) = 1.5 * 8/3
                ' = 4.
                kls(3, 3) = (4 + phi) * Tm
                kls(3, 6) = (2 - phi) * Tm
        End Select
        ' This must follow the Select, because it copies the rotation term set there.
        kls(6, 6) = kls(3, 3)
        '*************************************************************
        kls(3, 5) = -n
        kls(5, 3) = kls(3, 5)
        '*************************************************************
        kls(5, 6) = kls(3, 5)
        kls(6, 5) = kls(5, 6)
        '*************************************************************
        kls(6, 3) = kls(3, 6)
    End Sub

    Public Sub AssembleTransformed(ByRef kls As Double(,), ByRef coordinates As Double(,))
        Dim t(6, 6) As Double
        Dim tTransposed(6, 6) As Double
        Dim product(6, 6) As Double
        Dim inner, rows, cols As Short
        BuildRotationMatrix(t, coordinates)
        rows = 6
        inner = 6
        cols = 6
        ' kls is written only by the second product, after product already holds T transposed
        ' times the local k.
        TransposeMatrix(t, tTransposed)
        FiniteElementMath.MultiplyMatrices(tTransposed, kls, product, rows, inner, cols)
        FiniteElementMath.MultiplyMatrices(product, t, kls, rows, inner, cols)
    End Sub

    Public Sub BuildRotationMatrix(ByRef t As Double(,), ByRef coordinates As Double(,))
        Dim l1, l2, m11, m21, l, dx, dy, sinteta, costeta, Tr, z, c As Double
        Dim n, r As Short
        ' Only the two 3×3 node blocks are written afterwards, so this clearing keeps every entry
        ' that couples node 1 to node 2 at zero.
        For n = 1 To 6
            For r = 1 To 6
                t(n, r) = 0
            Next
        Next
        l1 = coordinates(1, 1)
        m11 = coordinates(1, 2)
        m21 = coordinates(2, 1)
        l2 = coordinates(2, 2)
        z = 0
        dx = m21 - l1
        dy = l2 - m11
        l = Math.Sqrt((l2 - m11) ^ 2 + (m21 - l1) ^ 2)
        costeta = dx / l
        sinteta = dy / l
        ' Because c is zero, Tr is the absolute value of costeta.
        c = 0
        Tr = Math.Sqrt(costeta ^ 2 + c ^ 2)
        '****Assembling['T']******
        If Tr <> 0 Then
            ' For costeta > 0 this is the rotation [cos sin; -sin cos] with t(3,3) = 1. For a
            ' member pointing along -X (cos = -1, sin = 0), row 2 becomes [0 1 0] and t(3,3) = -1.
            t(1, 1) = costeta
            t(1, 2) = sinteta
            t(1, 3) = 0
            t(2, 1) = -(costeta * sinteta) / Tr
            t(2, 2) = Tr
            t(2, 3) = 0
            t(3, 1) = 0
            t(3, 2) = 0
            t(3, 3) = costeta / Tr
        End If
        '*****************************
        If Tr = 0 Then
            ' z is zero, so cos(z) = 1 and sin(z) = 0. For an upward member (sin = 1), row 1 is [0
            ' 1 0] and row 2 is [-1 0 0].
            t(1, 1) = 0
            t(1, 2) = sinteta
            t(1, 3) = 0
            t(2, 1) = -sinteta * Math.Cos(z)
            t(2, 2) = 0
            t(2, 3) = Math.Sin(z)
            t(3, 1) = sinteta * Math.Sin(z)
            t(3, 2) = 0
            t(3, 3) = Math.Cos(z)
        End If
        '*******************************************************
        t(4, 4) = t(1, 1)
        t(4, 5) = t(1, 2)
        t(5, 4) = t(2, 1)
        t(5, 5) = t(2, 2)
        t(6, 6) = t(3, 3)
    End Sub

    Public Sub TransposeMatrix(ByRef matrix As Double(,), ByRef transposed As Double(,))
        Dim r, c As Short
        '***********Transposed matrix building********
        For r = 1 To 6
            For c = 1 To 6
                transposed(c, r) = matrix(r, c)
            Next
        Next
    End Sub
End Module
