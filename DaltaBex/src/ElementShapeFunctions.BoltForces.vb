Imports System.Math

Partial Module ElementShapeFunctions
    ''' <summary>
    ''' For every bolt element active at this stage, this interpolates the displacements and nodal
    ''' forces of its two host plane elements at the bolt's two end points. Both results go to the
    ''' end-force or reaction routine. SolverState.Mode picks the host element family: 1 is the
    ''' three-node triangle, 2 the six-node triangle, 3 the four-node quadrilateral and 4 the
    ''' eight-node quadrilateral.
    ''' </summary>
    Public Sub ComputeElementShapes(
    ByRef stage As Integer, ByRef nodalForces() As Double, ByRef results(,) As Double, ByRef phase As Integer, Optional ByRef previousResults(,) As Double = Nothing)
        ' All five are Short, the loop counter k included. The upper bound from UBound is
        ' converted to Short when the loop starts, so a BoltElements upper bound above 32767
        ' raises OverflowException before any bolt is handled. NNmax, the count of active bolts,
        ' has the same limit.
        Dim k, NNmax, NDOF, row, col As Short
        ' lay, NodeElm and PEd carry the sizes handed to FiniteElementMath.MultiplyMatrices. For
        ' the triangle case the values 4, 12 and 1 match a 4 x 12 PED_Field times a 12 x 1 vector,
        ' giving a 4 x 1 result.
        Dim lay, NodeElm, PEd As Integer
        ' The arrays are declared empty and take their sizes from the ReDim in whichever case
        ' runs. All indexing starts at 1, so row and column 0 of each array stay unused. U_Field
        ' and G_Field are column vectors over the DOFs of both hosts. PED_Field is the
        ' interpolation matrix, and the two Stress_vector arrays receive the 4 x 1 products. PF,
        ' nodes and ZY hold the shape values and corner coordinates.
        Dim U_Field(,), PED_Field(,), Stress_vectorPF(,), G_Field(,), Stress_vectorMF(,), PF(,), nodes(,), ZY(,) As Double
        ' s and t are the x and y of bolt end 1, and ND and ZO those of end 2. coeff and coeffm
        ' are the local coordinates of end 1 inside its host: area coordinates for triangles and
        ' natural coordinates for quadrilaterals. coeff2 and coeffm2 are the same for end 2.
        Dim coeff, coeffm, coeff2, coeffm2, s, t, ND, ZO As Double
        ' Only cases 3 and 4 use these. The E_ and EM_ names hold signed sums of corner x values
        ' and the N_ and NM_ names the same sums of corner y values. eq_m, eq_q and eq_p are the
        ' quadratic coefficients, and rootA and rootB its roots. All of them are overwritten for
        ' end 2 once end 1 is finished.
        Dim E_C_1, ET_C_1, E_T_1, EM_C_1, N_C_1, NT_C_1, N_T_1, NM_C_1, eq_m, eq_q, eq_p, rootA, rootB As Double
        ' NNmax counts only bolts that pass the type and stage test, so it is a running index over
        ' active bolts, not k. The first active bolt receives 1.
        NNmax = 0
        ' Index 0 of BoltElements is never visited, and with an upper bound of 0 the loop body
        ' never runs.
        For k = 1 To UBound(ModelData.BoltElements)
            ' End 1 (s, t) is located in PlaneElement(1) and end 2 (ND, ZO) in PlaneElement(2).
            ' These four values are read for every bolt, including those skipped below.
            s = ModelData.BoltElements(k).XValues(1)
            t = ModelData.BoltElements(k).YValues(1)
            ND = ModelData.BoltElements(k).XValues(2)
            ZO = ModelData.BoltElements(k).YValues(2)
            ' A Mode outside 1 to 4 matches no case, so every bolt is skipped and NNmax stays at
            ' 0.
            Select Case SolverState.Mode
                ' Each case runs the same sequence. It sizes and clears the arrays, counts the
                ' bolt, loads the host corners, finds both end points' local coordinates and fills
                ' PED_Field. It then gathers displacements and forces, multiplies, and passes the
                ' results on. The cases differ only in the DOF count per host and in the shape
                ' functions.
                Case 1
                    ' Only bolts of this one model type installed at or before the current stage
                    ' are processed. Bolts of later stages are ignored.
                    If ModelData.BoltElements(k).ModelType = ResourceStrings.GetString(20327) And ModelData.BoltElements(k).Stage <= stage Then
                        ' -------------------------------------------------------------
                        ReDim U_Field(12, 1)
                        ' PED_Field is a 4 x 12 interpolation matrix. Rows 1 and 2 give x and y at
                        ' end 1 from the six DOFs of PlaneElement(1) in columns 1 to 6. Rows 3 and
                        ' 4 give x and y at end 2 from PlaneElement(2) in columns 7 to 12. Odd
                        ' columns carry x DOFs and even columns y DOFs, matching the interleaved
                        ' order of U_Field and G_Field.
                        ReDim PED_Field(4, 12)
                        ' The result vectors are created anew by ReDim for each bolt, so they
                        ' start at zero and hold nothing from the previous bolt.
                        ReDim Stress_vectorPF(4, 1)
                        ' G_Field takes the nodal-force entries of both hosts in the same
                        ' interleaved order as U_Field, so a single PED_Field serves both
                        ' products.
                        ReDim G_Field(12, 1)
                        ReDim Stress_vectorMF(4, 1)
                        ' Every entry not set below must stay zero, or a row would pick up DOFs of
                        ' the other host element or the other direction.
                        For row = 1 To 4
                            ' The inner bound matches the PED_Field width of this case, 12. The
                            ' later cases use 24, 16 and 32.
                            For col = 1 To 12
                                PED_Field(row, col) = 0
                            Next
                        Next
                        ' NNmax is incremented before the call, so the callee sees the count
                        ' including this bolt.
                        NNmax += 1
                        ' PF holds the shape-function values with one row per bolt end. nodes
                        ' holds x and ZY holds y, both indexed (node, host element).
                        ReDim PF(2, 3), nodes(3, 2), ZY(3, 2)
                        ' Each lookup goes from bolt to host element through PlaneElement, then
                        ' from element to global node number through Nodes(i), then from node to
                        ' its coordinates. Column 1 of nodes and ZY belongs to PlaneElement(1) and
                        ' column 2 to PlaneElement(2). The node order here fixes which area
                        ' coordinate belongs to which node.
                        nodes(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).XCoordinate
                        ZY(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).YCoordinate
                        nodes(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).XCoordinate
                        ZY(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).YCoordinate
                        nodes(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).XCoordinate
                        ZY(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).YCoordinate
                        ' The second host's corners are read now, before any area coordinate is
                        ' computed, so column 2 is ready when the end-2 formulas run. If both ends
                        ' name the same host element, both columns hold the same three corners.
                        nodes(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).XCoordinate
                        ZY(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).YCoordinate
                        nodes(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).XCoordinate
                        ZY(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).YCoordinate
                        nodes(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).XCoordinate
                        ZY(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).YCoordinate

                        ' coeff and coeffm are the area coordinates L1 and L2 of end 1, found by
                        ' Cramer's rule. The shared divisor is the signed double area, so either
                        ' node winding gives the same values. For corners (0,0), (1,0), (0,1) and
                        ' end (0.25, 0.25), the divisor is -1 and coeff = -0.5 / -1 = 0.5.
                        coeff = (-ZY(2, 1) * s + nodes(3, 1) * ZY(2, 1) + ZY(3, 1) * s + nodes(2, 1) * t - nodes(2, 1) * ZY(3, 1) -
                                nodes(3, 1) * t) / (-nodes(1, 1) * ZY(2, 1) + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * ZY(2, 1) + nodes(2, 1) *
                                ZY(1, 1) - nodes(2, 1) * ZY(3, 1) - nodes(3, 1) * ZY(1, 1))
                        ' In the same example coeffm = -0.25 / -1 = 0.25. Collinear corners make
                        ' the divisor zero, and Double division then gives Infinity or NaN without
                        ' raising an error. Nothing checks that the end lies inside the triangle:
                        ' a point outside gives coordinates outside [0, 1] and the result
                        ' extrapolates.
                        coeffm = (ZY(1, 1) * s - nodes(3, 1) * ZY(1, 1) - ZY(3, 1) * s - nodes(1, 1) * t + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * t) / (-nodes(1, 1) *
                                ZY(2, 1) + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * ZY(2, 1) + nodes(2, 1) * ZY(1, 1) - nodes(2, 1) * ZY(3, 1) - nodes(3, 1) * ZY(1, 1))
                        ' Row 1 of PF belongs to end 1 and row 2 to end 2. Column j holds the
                        ' shape value of host node j.
                        PF(1, 1) = coeff
                        PF(1, 2) = coeffm
                        ' L3 is taken from the partition of unity, so the three values always sum
                        ' to 1. In the example L3 = 1 - 0.5 - 0.25 = 0.25.
                        PF(1, 3) = 1 - coeff - coeffm
                        ' Row 1 takes each value in the odd column and row 2 in the next even
                        ' column. Dotting a row with U_Field therefore gives N1*u1 + N2*u2 + N3*u3
                        ' in one direction only.
                        PED_Field(1, 1) = PF(1, 1)
                        ' Node j's value goes to column 2j - 1 in row 1 and to column 2j in row 2.
                        ' So node 2 lands in columns 3 and 4, and node 3 in columns 5 and 6.
                        PED_Field(1, 3) = PF(1, 2)
                        PED_Field(1, 5) = PF(1, 3)
                        PED_Field(2, 2) = PF(1, 1)
                        PED_Field(2, 4) = PF(1, 2)
                        PED_Field(2, 6) = PF(1, 3)
                        ' These are the same formulas for end 2 (ND, ZO) in the second host
                        ' triangle.
                        coeff2 = (-ZY(2, 2) * ND + nodes(3, 2) * ZY(2, 2) + ZY(3, 2) * ND + nodes(2, 2) * ZO - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) *
                                ZO) / (-nodes(1, 2) * ZY(2, 2) + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZY(2, 2) + nodes(2, 2) * ZY(1, 2) - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) * ZY(1, 2))
                        ' Only the column index of nodes and ZY and the point (ND, ZO) differ from
                        ' the end-1 formulas. The divisor is now the signed double area of the
                        ' second host.
                        coeffm2 = (ZY(1, 2) * ND - nodes(3, 2) * ZY(1, 2) - ZY(3, 2) * ND - nodes(1, 2) * ZO + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZO) / (-nodes(1, 2) * ZY(2, 2) + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZY(2, 2) + nodes(2, 2) *
                                ZY(1, 2) - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) * ZY(1, 2))
                        ' If end 2 sits exactly on corner 1 of its host, coeff2 = 1 and coeffm2 =
                        ' 0. Then PF(2,1) = 1 and the other two values are 0, so the interpolated
                        ' values equal that node's values.
                        PF(2, 1) = coeff2
                        PF(2, 2) = coeffm2
                        PF(2, 3) = 1 - coeff2 - coeffm2
                        ' End-2 entries start at column 7, after the six DOFs of the first host.
                        PED_Field(3, 7) = PF(2, 1)
                        PED_Field(3, 9) = PF(2, 2)
                        PED_Field(3, 11) = PF(2, 3)
                        PED_Field(4, 8) = PF(2, 1)
                        PED_Field(4, 10) = PF(2, 2)
                        PED_Field(4, 12) = PF(2, 3)
                        ' phase selects the pair of MatrixB columns: phase 1 reads columns 1 and
                        ' 2, and phase 2 reads columns 3 and 4. CShort raises OverflowException if
                        ' 2 * phase - 2 falls outside the Short range.
                        NDOF = CShort(2 * phase - 2)
                        ' MatrixB rows are indexed by node number plus one. Only the displacements
                        ' are divided by 100; the forces in G_Field are used as stored.
                        U_Field(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 2 + NDOF)) / 100
                        ' Rows 7 to 12 repeat the pattern for PlaneElement(2) and line up with
                        ' columns 7 to 12 of PED_Field rows 3 and 4.
                        U_Field(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 2 + NDOF)) / 100

                        ' nodalForces holds two entries per node, x at 2n - 1 and y at 2n, so node
                        ' 5 reads entries 9 and 10. It is indexed by node number directly, while
                        ' MatrixB rows are offset by one.
                        G_Field(1, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) - 1)
                        G_Field(2, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1))
                        G_Field(3, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) - 1)
                        G_Field(4, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2))
                        G_Field(5, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) - 1)
                        G_Field(6, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3))
                        ' Entries 7 to 12 come from PlaneElement(2). A node shared by both hosts
                        ' is read twice, once in each half of the vector.
                        G_Field(7, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) - 1)
                        G_Field(8, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1))
                        G_Field(9, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) - 1)
                        G_Field(10, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2))
                        G_Field(11, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) - 1)
                        G_Field(12, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3))

                        ' Both calls pass 4, the DOF count and 1, in that order; the variables are
                        ' only reassigned between them. PED_Field times U_Field gives x1, y1, x2,
                        ' y2 displacements at the two ends. PED_Field times G_Field gives the
                        ' forces in the same order.
                        lay = 4
                        NodeElm = 12
                        PEd = 1
                        ' Take end 1 at area coordinates 0.5, 0.25 and 0.25, with host x
                        ' displacements 2, 4 and 0 after the division by 100. Row 1 of
                        ' Stress_vectorPF then comes out as 0.5*2 + 0.25*4 + 0.25*0 = 2.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, U_Field, Stress_vectorPF, lay, NodeElm, PEd)
                        PEd = 4
                        NodeElm = 12
                        lay = 1
                        ' The same matrix is reused, so the forces are weighted exactly as the
                        ' displacements were. The end-1 x force is N1*f1x + N2*f2x + N3*f3x over
                        ' the first host's nodes.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, G_Field, Stress_vectorMF, PEd, NodeElm, lay)
                        ' Phase 1 goes to ComputeBeamEndForces. Any other phase value goes to
                        ' ApplyBeamReactions, which also receives previousResults; that argument
                        ' is Nothing when the caller omits it.
                        If phase = 1 Then
                            ' The displacement vector is passed first and the force vector fifth.
                            ' Both callees receive k and NNmax, so they have the bolt's index in
                            ' BoltElements and its running position among active bolts.
                            Call ComputeBeamEndForces(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results)
                        Else
                            ' A phase other than 1 reaches this call only after its MatrixB column
                            ' pair has been read above with the offset 2 * phase - 2.
                            Call ApplyBeamReactions(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results, previousResults)
                        End If
                        ' -------------------------------------------------------------
                    End If
                ' Six-node triangle hosts use 12 DOFs each, so end 2 occupies columns 13 to 24.
                Case 2
                    ' The test uses And, not AndAlso, so both comparisons are evaluated for every
                    ' bolt. A bolt must match the string returned by
                    ' ResourceStrings.GetString(20327) and have a Stage no later than the stage
                    ' argument.
                    If ModelData.BoltElements(k).ModelType = ResourceStrings.GetString(20327) And ModelData.BoltElements(k).Stage <= stage Then
                        ' -------------------------------------------------------------
                        ReDim U_Field(24, 1)
                        ReDim PED_Field(4, 24)
                        ReDim Stress_vectorPF(4, 1)
                        ReDim G_Field(24, 1)
                        ReDim Stress_vectorMF(4, 1)
                        For row = 1 To 4
                            For col = 1 To 24
                                PED_Field(row, col) = 0
                            Next
                        Next
                        ' The count rises only after the type and stage test, as in the other
                        ' cases. Active bolts are therefore numbered 1, 2, 3 in BoltElements
                        ' order, whatever the host family.
                        NNmax += 1
                        ' Only the three corner coordinates are loaded. Nodes 4 to 6 play no part
                        ' in locating the end point, so the point is placed as if the edges were
                        ' straight with midside nodes at their midpoints.
                        ReDim PF(2, 6), nodes(3, 2), ZY(3, 2)
                        ' nodes and ZY are sized for three corners although the host has six
                        ' nodes, while PF has six columns for the six quadratic shape values.
                        nodes(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).XCoordinate
                        ZY(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).YCoordinate
                        nodes(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).XCoordinate
                        ZY(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).YCoordinate
                        nodes(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).XCoordinate
                        ZY(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).YCoordinate
                        ' The second host's three corners fill column 2 before either end is
                        ' located.
                        nodes(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).XCoordinate
                        ZY(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).YCoordinate
                        nodes(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).XCoordinate
                        ZY(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).YCoordinate
                        nodes(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).XCoordinate
                        ZY(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).YCoordinate

                        ' These are the same linear area coordinates as in case 1, computed from
                        ' the corners only.
                        coeff = (-ZY(2, 1) * s + nodes(3, 1) * ZY(2, 1) + ZY(3, 1) * s + nodes(2, 1) * t - nodes(2, 1) * ZY(3, 1) -
                            nodes(3, 1) * t) / (-nodes(1, 1) * ZY(2, 1) + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * ZY(2, 1) + nodes(2, 1) *
                            ZY(1, 1) - nodes(2, 1) * ZY(3, 1) - nodes(3, 1) * ZY(1, 1))
                        ' coeffm is L2 of end 1. L3 is not stored; each expression below writes it
                        ' inline as 1 - coeff - coeffm.
                        coeffm = (ZY(1, 1) * s - nodes(3, 1) * ZY(1, 1) - ZY(3, 1) * s - nodes(1, 1) * t + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * t) / (-nodes(1, 1) *
                                ZY(2, 1) + nodes(1, 1) * ZY(3, 1) + nodes(3, 1) * ZY(2, 1) + nodes(2, 1) * ZY(1, 1) - nodes(2, 1) * ZY(3, 1) - nodes(3, 1) * ZY(1, 1))
                        ' These are the quadratic triangle functions in the area coordinates. Node
                        ' 4 must lie between nodes 1 and 2, node 5 between 2 and 3, and node 6
                        ' between 3 and 1, matching the products coeff*coeffm, coeffm*L3 and
                        ' L3*coeff. At the centroid, where every L is 1/3, the corner values are
                        ' -1/9 and the midside values 4/9, which sum to 1.
                        PF(1, 1) = coeff * (2 * coeff - 1) 'N(1)
                        PF(1, 2) = coeffm * (2 * coeffm - 1) 'N(2)
                        PF(1, 3) = (1 - coeff - coeffm) * (2 * (1 - coeff - coeffm) - 1) 'N(3)
                        ' At the midpoint of edge 1-2, where coeff = coeffm = 0.5, PF(1,4) =
                        ' 4*0.5*0.5 = 1 and PF(1,1) = 0.5*(1 - 1) = 0.
                        PF(1, 4) = 4 * coeff * coeffm
                        PF(1, 5) = 4 * coeffm * (1 - coeff - coeffm)
                        PF(1, 6) = 4 * (1 - coeff - coeffm) * coeff
                        ' In row 1 the corner values fill columns 1, 3 and 5 and the midside
                        ' values fill 7, 9 and 11. Row 2 takes the same values one column later,
                        ' lining up with nodes 1 to 6 in U_Field.
                        PED_Field(1, 1) = PF(1, 1)
                        PED_Field(1, 3) = PF(1, 2)
                        PED_Field(1, 5) = PF(1, 3)
                        PED_Field(1, 7) = PF(1, 4)
                        PED_Field(1, 9) = PF(1, 5)
                        PED_Field(1, 11) = PF(1, 6)
                        PED_Field(2, 2) = PF(1, 1)
                        PED_Field(2, 4) = PF(1, 2)
                        PED_Field(2, 6) = PF(1, 3)
                        PED_Field(2, 8) = PF(1, 4)
                        PED_Field(2, 10) = PF(1, 5)
                        PED_Field(2, 12) = PF(1, 6)
                        ' End 2 uses the same three-corner formulas on column 2 of nodes and ZY,
                        ' with the point (ND, ZO).
                        coeff2 = (-ZY(2, 2) * ND + nodes(3, 2) * ZY(2, 2) + ZY(3, 2) * ND + nodes(2, 2) * ZO - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) *
                                    ZO) / (-nodes(1, 2) * ZY(2, 2) + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZY(2, 2) + nodes(2, 2) *
                                            ZY(1, 2) - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) * ZY(1, 2))
                        coeffm2 = (ZY(1, 2) * ND - nodes(3, 2) * ZY(1, 2) - ZY(3, 2) * ND - nodes(1, 2) * ZO + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZO) / (-nodes(1, 2) * ZY(2, 2) + nodes(1, 2) * ZY(3, 2) + nodes(3, 2) * ZY(2, 2) + nodes(2, 2) *
                                    ZY(1, 2) - nodes(2, 2) * ZY(3, 2) - nodes(3, 2) * ZY(1, 2))
                        ' The quadratic functions for end 2 mirror those of end 1, with coeff2 and
                        ' coeffm2 in place of coeff and coeffm. Their values fill row 2 of PF.
                        PF(2, 1) = coeff2 * (2 * coeff2 - 1)
                        PF(2, 2) = coeffm2 * (2 * coeffm2 - 1)
                        PF(2, 3) = (1 - coeff2 - coeffm2) * (2 * (1 - coeff2 - coeffm2) - 1)
                        PF(2, 4) = 4 * coeff2 * coeffm2
                        PF(2, 5) = 4 * coeffm2 * (1 - coeff2 - coeffm2)
                        PF(2, 6) = 4 * (1 - coeff2 - coeffm2) * coeff2
                        ' End-2 columns start at 13, after the twelve DOFs of the first host.
                        PED_Field(3, 13) = PF(2, 1)
                        PED_Field(3, 15) = PF(2, 2)
                        PED_Field(3, 17) = PF(2, 3)
                        PED_Field(3, 19) = PF(2, 4)
                        PED_Field(3, 21) = PF(2, 5)
                        PED_Field(3, 23) = PF(2, 6)
                        PED_Field(4, 14) = PF(2, 1)
                        PED_Field(4, 16) = PF(2, 2)
                        PED_Field(4, 18) = PF(2, 3)
                        PED_Field(4, 20) = PF(2, 4)
                        PED_Field(4, 22) = PF(2, 5)
                        PED_Field(4, 24) = PF(2, 6)
                        ' NDOF is recomputed in each case from the same phase and gives the same
                        ' MatrixB column offset as in case 1.
                        NDOF = CShort(2 * phase - 2)
                        ' DOF order is nodes 1 to 6 of PlaneElement(1), then nodes 1 to 6 of
                        ' PlaneElement(2), x before y. This order must match the PED_Field columns
                        ' set above.
                        U_Field(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 2 + NDOF)) / 100
                        ' Nodes 4 to 6 of each host contribute displacements even though only the
                        ' corners placed the end point. Rows 7 to 12 hold the midside nodes of
                        ' PlaneElement(1).
                        U_Field(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 2 + NDOF)) / 100
                        U_Field(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) + 1, 1 + NDOF)) / 100
                        U_Field(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) + 1, 2 + NDOF)) / 100
                        U_Field(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) + 1, 1 + NDOF)) / 100
                        U_Field(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) + 1, 2 + NDOF)) / 100
                        ' PlaneElement(2) starts at row 13, matching the first end-2 column of
                        ' PED_Field.
                        U_Field(13, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(14, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(15, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(16, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(17, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(18, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 2 + NDOF)) / 100
                        U_Field(19, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(20, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 2 + NDOF)) / 100
                        U_Field(21, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) + 1, 1 + NDOF)) / 100
                        U_Field(22, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) + 1, 2 + NDOF)) / 100
                        U_Field(23, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) + 1, 1 + NDOF)) / 100
                        U_Field(24, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) + 1, 2 + NDOF)) / 100

                        ' The force entries follow the same node order as U_Field, with no
                        ' division. Rows 1 to 12 belong to the first host's six nodes.
                        G_Field(1, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) - 1)
                        G_Field(2, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1))
                        G_Field(3, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) - 1)
                        G_Field(4, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2))
                        G_Field(5, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) - 1)
                        G_Field(6, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3))
                        G_Field(7, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) - 1)
                        G_Field(8, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4))
                        G_Field(9, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) - 1)
                        G_Field(10, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5))
                        G_Field(11, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) - 1)
                        G_Field(12, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6))
                        ' From row 13 on, the entries come from the six nodes of PlaneElement(2).
                        G_Field(13, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) - 1)
                        G_Field(14, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1))
                        G_Field(15, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) - 1)
                        G_Field(16, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2))
                        G_Field(17, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) - 1)
                        G_Field(18, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3))
                        G_Field(19, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) - 1)
                        G_Field(20, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4))
                        G_Field(21, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) - 1)
                        G_Field(22, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5))
                        G_Field(23, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) - 1)
                        G_Field(24, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6))

                        ' NodeElm must equal the column count of PED_Field for this case, which is
                        ' 24.
                        lay = 4
                        NodeElm = 24
                        PEd = 1
                        ' Only columns 1 to 12 of rows 1 and 2, and columns 13 to 24 of rows 3 and
                        ' 4, can be nonzero. Each end therefore draws only on its own host's DOFs.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, U_Field, Stress_vectorPF, lay, NodeElm, PEd)
                        PEd = 4
                        NodeElm = 24
                        lay = 1
                        ' The x force at end 1 is the sum over j of PF(1, j) times node j's x
                        ' force in G_Field. Rows 3 and 4 do the same for end 2 with the PF row 2
                        ' values.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, G_Field, Stress_vectorMF, PEd, NodeElm, lay)
                        ' The dispatch matches case 1. Only the sizes of the arrays built above
                        ' differ.
                        If phase = 1 Then
                            Call ComputeBeamEndForces(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results)
                        Else
                            Call ApplyBeamReactions(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results, previousResults)
                        End If
                        ' -------------------------------------------------------------
                    End If
                ' Four-node quadrilateral hosts use 8 DOFs each, so end 2 occupies columns 9 to
                ' 16.
                Case 3
                    ' The quadrilateral cases cannot invert the mapping with a closed linear
                    ' formula, because the bilinear map from natural to global coordinates
                    ' contains a coeff*coeffm term. They solve a quadratic in coeffm instead.
                    If ModelData.BoltElements(k).ModelType = ResourceStrings.GetString(20327) And ModelData.BoltElements(k).Stage <= stage Then
                        ' -------------------------------------------------------------
                        ReDim U_Field(16, 1)
                        ReDim PED_Field(4, 16)
                        ReDim Stress_vectorPF(4, 1)
                        ReDim G_Field(16, 1)
                        ReDim Stress_vectorMF(4, 1)
                        For row = 1 To 4
                            For col = 1 To 16
                                PED_Field(row, col) = 0
                            Next
                        Next
                        ' As in the triangle cases, the count rises only for bolts that pass the
                        ' test.
                        NNmax += 1
                        ' nodes and ZY grow to four rows here for the quadrilateral corners.
                        ReDim PF(2, 4), nodes(4, 2), ZY(4, 2)
                        ' Corners are read in element node order 1 to 4. The order must run around
                        ' the boundary as the sign patterns below expect, with corners at (-1,-1),
                        ' (1,-1), (1,1) and (-1,1).
                        nodes(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).XCoordinate
                        ZY(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).YCoordinate
                        nodes(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).XCoordinate
                        ZY(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).YCoordinate
                        nodes(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).XCoordinate
                        ZY(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).YCoordinate
                        nodes(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4)).XCoordinate
                        ZY(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4)).YCoordinate
                        nodes(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).XCoordinate
                        ZY(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).YCoordinate
                        nodes(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).XCoordinate
                        ZY(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).YCoordinate
                        nodes(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).XCoordinate
                        ZY(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).YCoordinate
                        nodes(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4)).XCoordinate
                        ZY(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4)).YCoordinate

                        ' These are the terms of the bilinear map with corners at (-1,-1), (1,-1),
                        ' (1,1), (-1,1): 4x = E_C_1 + coeff*E_T_1 + coeffm*ET_C_1 +
                        ' coeff*coeffm*EM_C_1. The y equation has the same form with the N_ terms.
                        E_C_1 = nodes(1, 1) + nodes(2, 1) + nodes(3, 1) + nodes(4, 1)
                        ET_C_1 = -nodes(1, 1) - nodes(2, 1) + nodes(3, 1) + nodes(4, 1)
                        E_T_1 = -nodes(1, 1) + nodes(2, 1) + nodes(3, 1) - nodes(4, 1)
                        EM_C_1 = nodes(1, 1) - nodes(2, 1) + nodes(3, 1) - nodes(4, 1)
                        ' For the same trapezoid, N_C_1 = 2, NT_C_1 = 2, N_T_1 = 0 and NM_C_1 = 0.
                        ' At the centre the y equation gives 4y = 2, so y = 0.5, which matches the
                        ' end point of the example.
                        N_C_1 = ZY(1, 1) + ZY(2, 1) + ZY(3, 1) + ZY(4, 1)
                        NT_C_1 = -ZY(1, 1) - ZY(2, 1) + ZY(3, 1) + ZY(4, 1)
                        N_T_1 = -ZY(1, 1) + ZY(2, 1) + ZY(3, 1) - ZY(4, 1)
                        NM_C_1 = ZY(1, 1) - ZY(2, 1) + ZY(3, 1) - ZY(4, 1)
                        ' Eliminating coeff from the x and y equations leaves eq_m*coeffm^2 +
                        ' eq_q*coeffm + eq_p = 0. For corners (0,0), (2,0), (1,1), (0,1) and end
                        ' (0.75, 0.5), this gives eq_m = -2, eq_q = 6 and eq_p = 0, with roots 0
                        ' and 3.
                        eq_m = EM_C_1 * NT_C_1 - NM_C_1 * ET_C_1
                        eq_q = N_C_1 * EM_C_1 + E_T_1 * NT_C_1 - ET_C_1 * N_T_1 + 4 * s * NM_C_1 - E_C_1 * NM_C_1 - 4 * t * EM_C_1
                        eq_p = N_C_1 * E_T_1 + 4 * N_T_1 * s - N_T_1 * E_C_1 - 4 * t * E_T_1
                        ' eq_m is zero for a parallelogram, where EM_C_1 and NM_C_1 both vanish,
                        ' and the equation is then linear. An eq_m below 1e-10, left by rounding, takes
                        ' the linear formula too, as the quadratic one would cancel to a wrong root.
                        If Abs(eq_m) >= 0.0000000001 Then
                            ' A negative discriminant makes Sqrt return NaN, and both roots and
                            ' every shape value built from them are then NaN.
                            rootA = (-eq_q + Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            rootB = (-eq_q - Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            ' The root inside [-1, 1] lies inside the element. rootB is taken
                            ' whenever rootA falls outside that range, with no range check of its
                            ' own. In the example above, rootA = 0 is kept and 3 is discarded.
                            If rootA >= -1 And rootA <= 1 Then
                                coeffm = rootA
                            Else
                                ' rootB is kept even if it also lies outside [-1, 1]. An end point
                                ' outside the host then gets natural coordinates beyond the
                                ' element, and the shape values extrapolate.
                                coeffm = rootB
                            End If
                        Else
                            ' In the linear case coeffm = -eq_p / eq_q. For the square (0,0),
                            ' (2,0), (2,2), (0,2), this is t - 1, so the centre (1,1) gives 0. An
                            ' eq_q of zero gives Infinity or NaN.
                            If Abs(eq_m) < 0.0000000001 Then coeffm = -eq_p / eq_q
                        End If
                        ' coeff is solved from the x equation alone. Its divisor is the rate of x
                        ' along coeff at this coeffm, and a zero divisor gives Infinity or NaN
                        ' rather than an error. In the trapezoid example coeff = (3 - 3) / 3 = 0.
                        coeff = ((4 * s) - (E_C_1 + coeffm * ET_C_1)) / (E_T_1 + coeffm * EM_C_1)
                        ' These are the bilinear functions; at coeff = coeffm = 0 each one is
                        ' 0.25.
                        PF(1, 1) = 0.25 * (1 - coeff) * (1 - coeffm)
                        PF(1, 2) = 0.25 * (1 + coeff) * (1 - coeffm)
                        PF(1, 3) = 0.25 * (1 + coeff) * (1 + coeffm)
                        PF(1, 4) = 0.25 * (1 - coeff) * (1 + coeffm)
                        ' Corner j goes to column 2j - 1 of row 1 and column 2j of row 2, as in
                        ' the triangle cases, so columns 1 to 8 cover the first host.
                        PED_Field(1, 1) = PF(1, 1)
                        PED_Field(1, 3) = PF(1, 2)
                        PED_Field(1, 5) = PF(1, 3)
                        PED_Field(1, 7) = PF(1, 4)
                        PED_Field(2, 2) = PF(1, 1)
                        PED_Field(2, 4) = PF(1, 2)
                        PED_Field(2, 6) = PF(1, 3)
                        PED_Field(2, 8) = PF(1, 4)
                        ' The same working variables are overwritten for the second host, so the
                        ' end-1 results must already be stored in PED_Field before this point.
                        E_C_1 = nodes(1, 2) + nodes(2, 2) + nodes(3, 2) + nodes(4, 2)
                        ET_C_1 = -nodes(1, 2) - nodes(2, 2) + nodes(3, 2) + nodes(4, 2)
                        E_T_1 = -nodes(1, 2) + nodes(2, 2) + nodes(3, 2) - nodes(4, 2)
                        EM_C_1 = nodes(1, 2) - nodes(2, 2) + nodes(3, 2) - nodes(4, 2)
                        N_C_1 = ZY(1, 2) + ZY(2, 2) + ZY(3, 2) + ZY(4, 2)
                        NT_C_1 = -ZY(1, 2) - ZY(2, 2) + ZY(3, 2) + ZY(4, 2)
                        N_T_1 = -ZY(1, 2) + ZY(2, 2) + ZY(3, 2) - ZY(4, 2)
                        NM_C_1 = ZY(1, 2) - ZY(2, 2) + ZY(3, 2) - ZY(4, 2)
                        ' eq_m depends only on the second host's corners, while eq_q and eq_p also
                        ' take in the end point (ND, ZO).
                        eq_m = EM_C_1 * NT_C_1 - NM_C_1 * ET_C_1
                        eq_q = N_C_1 * EM_C_1 + E_T_1 * NT_C_1 - ET_C_1 * N_T_1 + 4 * ND * NM_C_1 - E_C_1 * NM_C_1 - 4 * ZO * EM_C_1
                        eq_p = N_C_1 * E_T_1 + 4 * N_T_1 * ND - N_T_1 * E_C_1 - 4 * ZO * E_T_1
                        ' The same threshold and root choice apply to end 2, so a parallelogram
                        ' host again takes the linear branch.
                        If Abs(eq_m) >= 0.0000000001 Then
                            rootA = (-eq_q + Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            rootB = (-eq_q - Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            If rootA >= -1 And rootA <= 1 Then
                                ' For end 2, the range test and the fallback to rootB work exactly
                                ' as for end 1.
                                coeffm2 = rootA
                            Else
                                coeffm2 = rootB
                            End If
                        Else
                            If Abs(eq_m) < 0.0000000001 Then coeffm2 = -eq_p / eq_q
                        End If
                        ' Once coeffm2 is known, the x equation is linear in coeff2, so a single
                        ' division gives it.
                        coeff2 = ((4 * ND) - (E_C_1 + coeffm2 * ET_C_1)) / (E_T_1 + coeffm2 * EM_C_1)
                        ' For an end 2 at the host's centre, each value is 0.25, so the
                        ' interpolated displacement is the plain average of the four corners.
                        PF(2, 1) = 0.25 * (1 - coeff2) * (1 - coeffm2)
                        PF(2, 2) = 0.25 * (1 + coeff2) * (1 - coeffm2)
                        PF(2, 3) = 0.25 * (1 + coeff2) * (1 + coeffm2)
                        PF(2, 4) = 0.25 * (1 - coeff2) * (1 + coeffm2)
                        ' End-2 columns start at 9, after the eight DOFs of the first host.
                        PED_Field(3, 9) = PF(2, 1)
                        PED_Field(3, 11) = PF(2, 2)
                        PED_Field(3, 13) = PF(2, 3)
                        PED_Field(3, 15) = PF(2, 4)
                        PED_Field(4, 10) = PF(2, 1)
                        PED_Field(4, 12) = PF(2, 2)
                        PED_Field(4, 14) = PF(2, 3)
                        PED_Field(4, 16) = PF(2, 4)
                        ' The MatrixB column pair again follows phase.
                        NDOF = CShort(2 * phase - 2)
                        ' Rows 1 to 8 hold the four nodes of PlaneElement(1), x before y, and rows
                        ' 9 to 16 those of PlaneElement(2).
                        U_Field(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 2 + NDOF)) / 100
                        U_Field(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 2 + NDOF)) / 100
                        U_Field(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(13, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(14, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 2 + NDOF)) / 100
                        U_Field(15, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(16, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 2 + NDOF)) / 100

                        ' The forces follow the same sixteen-entry order as U_Field, so the same
                        ' PED_Field columns weight them.
                        G_Field(1, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) - 1)
                        G_Field(2, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1))
                        G_Field(3, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) - 1)
                        G_Field(4, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2))
                        G_Field(5, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) - 1)
                        G_Field(6, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3))
                        G_Field(7, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) - 1)
                        G_Field(8, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4))
                        G_Field(9, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) - 1)
                        G_Field(10, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1))
                        G_Field(11, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) - 1)
                        G_Field(12, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2))
                        G_Field(13, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) - 1)
                        G_Field(14, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3))
                        G_Field(15, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) - 1)
                        G_Field(16, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4))

                        ' PED_Field is 4 x 16 here and both vectors are 16 x 1, so each product is
                        ' again 4 x 1.
                        lay = 4
                        ' NodeElm must equal the column count of PED_Field for this case, which is
                        ' 16.
                        NodeElm = 16
                        PEd = 1
                        ' Rows 1 and 2 of the result use only the first host's DOFs and rows 3 and
                        ' 4 only the second's, because the other columns of each row were cleared
                        ' above.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, U_Field, Stress_vectorPF, lay, NodeElm, PEd)
                        PEd = 4
                        NodeElm = 16
                        lay = 1
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, G_Field, Stress_vectorMF, PEd, NodeElm, lay)
                        ' The results go to the same two routines as in the triangle cases.
                        If phase = 1 Then
                            Call ComputeBeamEndForces(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results)
                        Else
                            Call ApplyBeamReactions(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results, previousResults)
                        End If
                        ' -------------------------------------------------------------
                    End If
                ' Eight-node quadrilateral hosts use 16 DOFs each, so end 2 occupies columns 17 to
                ' 32.
                Case 4
                    ' Bolts here pass through the same model type and stage test, evaluated with
                    ' And as in the other cases.
                    If ModelData.BoltElements(k).ModelType = ResourceStrings.GetString(20327) And ModelData.BoltElements(k).Stage <= stage Then
                        ' -------------------------------------------------------------
                        ReDim U_Field(32, 1)
                        ReDim PED_Field(4, 32)
                        ReDim Stress_vectorPF(4, 1)
                        ReDim G_Field(32, 1)
                        ReDim Stress_vectorMF(4, 1)
                        For row = 1 To 4
                            For col = 1 To 32
                                PED_Field(row, col) = 0
                            Next
                        Next
                        ' NNmax advances here, before any geometry is read, just as in cases 1 to
                        ' 3.
                        NNmax += 1
                        ' Only the four corners are loaded, so the end point is located with the
                        ' bilinear inverse of case 3. Nodes 5 to 8 do not affect where the point
                        ' falls. This matches the element only if its edges are straight with
                        ' midside nodes at their midpoints.
                        ReDim PF(2, 8), nodes(4, 2), ZY(4, 2)
                        ' nodes and ZY keep four rows, one per corner, while PF grows to eight
                        ' columns for the serendipity values.
                        nodes(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).XCoordinate
                        ZY(1, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1)).YCoordinate
                        nodes(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).XCoordinate
                        ZY(2, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2)).YCoordinate
                        nodes(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).XCoordinate
                        ZY(3, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3)).YCoordinate
                        nodes(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4)).XCoordinate
                        ZY(4, 1) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4)).YCoordinate
                        nodes(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).XCoordinate
                        ZY(1, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1)).YCoordinate
                        nodes(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).XCoordinate
                        ZY(2, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2)).YCoordinate
                        nodes(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).XCoordinate
                        ZY(3, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3)).YCoordinate
                        nodes(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4)).XCoordinate
                        ZY(4, 2) = ModelData.Nodes(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4)).YCoordinate

                        ' This is the same inverse mapping as in case 3, including the root choice
                        ' and the linear fallback.
                        E_C_1 = nodes(1, 1) + nodes(2, 1) + nodes(3, 1) + nodes(4, 1)
                        ET_C_1 = -nodes(1, 1) - nodes(2, 1) + nodes(3, 1) + nodes(4, 1)
                        E_T_1 = -nodes(1, 1) + nodes(2, 1) + nodes(3, 1) - nodes(4, 1)
                        EM_C_1 = nodes(1, 1) - nodes(2, 1) + nodes(3, 1) - nodes(4, 1)
                        N_C_1 = ZY(1, 1) + ZY(2, 1) + ZY(3, 1) + ZY(4, 1)
                        NT_C_1 = -ZY(1, 1) - ZY(2, 1) + ZY(3, 1) + ZY(4, 1)
                        N_T_1 = -ZY(1, 1) + ZY(2, 1) + ZY(3, 1) - ZY(4, 1)
                        NM_C_1 = ZY(1, 1) - ZY(2, 1) + ZY(3, 1) - ZY(4, 1)
                        ' For a parallelogram host, eq_m is zero and coeffm comes from the linear
                        ' branch. Otherwise the range test picks between the two roots.
                        eq_m = EM_C_1 * NT_C_1 - NM_C_1 * ET_C_1
                        eq_q = N_C_1 * EM_C_1 + E_T_1 * NT_C_1 - ET_C_1 * N_T_1 + 4 * s * NM_C_1 - E_C_1 * NM_C_1 - 4 * t * EM_C_1
                        eq_p = N_C_1 * E_T_1 + 4 * N_T_1 * s - N_T_1 * E_C_1 - 4 * t * E_T_1
                        ' The threshold, root formulas and choice of root are the same as in case
                        ' 3.
                        If Abs(eq_m) >= 0.0000000001 Then
                            rootA = (-eq_q + Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            rootB = (-eq_q - Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            If rootA >= -1 And rootA <= 1 Then
                                coeffm = rootA
                            Else
                                coeffm = rootB
                            End If
                        Else
                            If Abs(eq_m) < 0.0000000001 Then coeffm = -eq_p / eq_q
                        End If
                        ' coeff is worked out after the root choice, so a NaN coeffm from a
                        ' negative discriminant carries into coeff and into all eight shape
                        ' values.
                        coeff = ((4 * s) - (E_C_1 + coeffm * ET_C_1)) / (E_T_1 + coeffm * EM_C_1)
                        ' These are the serendipity functions with corners 1 to 4 at (-1,-1),
                        ' (1,-1), (1,1), (-1,1). Node 5 sits on edge 1-2, node 6 on 2-3, node 7 on
                        ' 3-4 and node 8 on 4-1. At the centre the corners give -0.25 and the
                        ' midsides 0.5, which sum to 1.
                        PF(1, 1) = 0.25 * (1 - coeff) * (coeffm - 1) * (1 + coeff + coeffm)
                        ' At corner 2, coeff = 1 and coeffm = -1, so PF(1,2) = 0.25*2*(-2)*(-1) =
                        ' 1. PF(1,1) is 0 there through its factor 1 - coeff.
                        PF(1, 2) = 0.25 * (1 + coeff) * (coeffm - 1) * (1 - coeff + coeffm)
                        PF(1, 3) = 0.25 * (1 + coeff) * (coeffm + 1) * (-1 + coeff + coeffm)
                        PF(1, 4) = 0.25 * (coeff - 1) * (coeffm + 1) * (coeff - coeffm + 1)
                        ' At midside node 5, coeff = 0 and coeffm = -1. So PF(1,5) = 0.5*2*1 = 1
                        ' and PF(1,1) = 0.25*1*(-2)*0 = 0.
                        PF(1, 5) = 0.5 * (1 - coeffm) * (1 - Pow(coeff, 2)) 'N(5)
                        PF(1, 6) = 0.5 * (1 + coeff) * (1 - Pow(coeffm, 2)) 'N(6)
                        PF(1, 7) = 0.5 * (1 + coeffm) * (1 - Pow(coeff, 2)) 'N(7)
                        PF(1, 8) = 0.5 * (1 - coeff) * (1 - Pow(coeffm, 2)) 'N(8)
                        ' Row 1 takes corners 1 to 4 in columns 1, 3, 5 and 7 and midside nodes 5
                        ' to 8 in columns 9, 11, 13 and 15. This matches the node order of U_Field
                        ' rows 1 to 16.
                        PED_Field(1, 1) = PF(1, 1)
                        PED_Field(1, 3) = PF(1, 2)
                        PED_Field(1, 5) = PF(1, 3)
                        PED_Field(1, 7) = PF(1, 4)
                        PED_Field(1, 9) = PF(1, 5)
                        PED_Field(1, 11) = PF(1, 6)
                        PED_Field(1, 13) = PF(1, 7)
                        PED_Field(1, 15) = PF(1, 8)
                        PED_Field(2, 2) = PF(1, 1)
                        PED_Field(2, 4) = PF(1, 2)
                        PED_Field(2, 6) = PF(1, 3)
                        PED_Field(2, 8) = PF(1, 4)
                        PED_Field(2, 10) = PF(1, 5)
                        PED_Field(2, 12) = PF(1, 6)
                        PED_Field(2, 14) = PF(1, 7)
                        PED_Field(2, 16) = PF(1, 8)
                        ' The working variables are overwritten here for end 2, after rows 1 and 2
                        ' of PED_Field have been filled.
                        E_C_1 = nodes(1, 2) + nodes(2, 2) + nodes(3, 2) + nodes(4, 2)
                        ET_C_1 = -nodes(1, 2) - nodes(2, 2) + nodes(3, 2) + nodes(4, 2)
                        E_T_1 = -nodes(1, 2) + nodes(2, 2) + nodes(3, 2) - nodes(4, 2)
                        EM_C_1 = nodes(1, 2) - nodes(2, 2) + nodes(3, 2) - nodes(4, 2)
                        N_C_1 = ZY(1, 2) + ZY(2, 2) + ZY(3, 2) + ZY(4, 2)
                        NT_C_1 = -ZY(1, 2) - ZY(2, 2) + ZY(3, 2) + ZY(4, 2)
                        N_T_1 = -ZY(1, 2) + ZY(2, 2) + ZY(3, 2) - ZY(4, 2)
                        NM_C_1 = ZY(1, 2) - ZY(2, 2) + ZY(3, 2) - ZY(4, 2)
                        ' The end-2 quadratic is rebuilt from the second host's sums, with ND and
                        ' ZO in place of s and t.
                        eq_m = EM_C_1 * NT_C_1 - NM_C_1 * ET_C_1
                        eq_q = N_C_1 * EM_C_1 + E_T_1 * NT_C_1 - ET_C_1 * N_T_1 + 4 * ND * NM_C_1 - E_C_1 * NM_C_1 - 4 * ZO * EM_C_1
                        eq_p = N_C_1 * E_T_1 + 4 * N_T_1 * ND - N_T_1 * E_C_1 - 4 * ZO * E_T_1
                        If Abs(eq_m) >= 0.0000000001 Then
                            rootA = (-eq_q + Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            rootB = (-eq_q - Sqrt((eq_q) ^ 2 - 4 * eq_m * eq_p)) / (2 * eq_m)
                            If rootA >= -1 And rootA <= 1 Then
                                coeffm2 = rootA
                            Else
                                coeffm2 = rootB
                            End If
                        Else
                            ' The end-2 linear fallback is written as a block If and acts like the
                            ' single-line form used for end 1.
                            If Abs(eq_m) < 0.0000000001 Then
                                coeffm2 = -eq_p / eq_q
                            End If
                        End If
                        ' coeff2 uses the chosen coeffm2 and the same divisor form as for end 1.
                        coeff2 = ((4 * ND) - (E_C_1 + coeffm2 * ET_C_1)) / (E_T_1 + coeffm2 * EM_C_1)
                        ' The eight values for end 2 use the same formulas with coeff2 and coeffm2
                        ' and fill row 2 of PF.
                        PF(2, 1) = 0.25 * (1 - coeff2) * (coeffm2 - 1) * (1 + coeff2 + coeffm2)
                        PF(2, 2) = 0.25 * (1 + coeff2) * (coeffm2 - 1) * (1 - coeff2 + coeffm2)
                        PF(2, 3) = 0.25 * (1 + coeff2) * (coeffm2 + 1) * (-1 + coeff2 + coeffm2)
                        PF(2, 4) = 0.25 * (coeff2 - 1) * (coeffm2 + 1) * (coeff2 - coeffm2 + 1)
                        PF(2, 5) = 0.5 * (1 - coeffm2) * (1 - Pow(coeff2, 2)) 'N(13)
                        PF(2, 6) = 0.5 * (1 + coeff2) * (1 - Pow(coeffm2, 2)) 'N(14)
                        PF(2, 7) = 0.5 * (1 + coeffm2) * (1 - Pow(coeff2, 2)) 'N(15)
                        PF(2, 8) = 0.5 * (1 - coeff2) * (1 - Pow(coeffm2, 2)) 'N(16)
                        ' End-2 columns start at 17, after the sixteen DOFs of the first host.
                        PED_Field(3, 17) = PF(2, 1)
                        PED_Field(3, 19) = PF(2, 2)
                        PED_Field(3, 21) = PF(2, 3)
                        PED_Field(3, 23) = PF(2, 4)
                        PED_Field(3, 25) = PF(2, 5)
                        PED_Field(3, 27) = PF(2, 6)
                        PED_Field(3, 29) = PF(2, 7)
                        PED_Field(3, 31) = PF(2, 8)
                        PED_Field(4, 18) = PF(2, 1)
                        PED_Field(4, 20) = PF(2, 2)
                        PED_Field(4, 22) = PF(2, 3)
                        PED_Field(4, 24) = PF(2, 4)
                        PED_Field(4, 26) = PF(2, 5)
                        PED_Field(4, 28) = PF(2, 6)
                        PED_Field(4, 30) = PF(2, 7)
                        PED_Field(4, 32) = PF(2, 8)
                        ' The same phase offset as in the other cases selects the MatrixB columns.
                        NDOF = CShort(2 * phase - 2)
                        ' Each host contributes eight nodes with x then y in node order. The total
                        ' of 32 must match NodeElm and the PED_Field columns.
                        U_Field(1, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(2, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(3, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(4, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(5, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(6, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) + 1, 2 + NDOF)) / 100
                        U_Field(7, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(8, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) + 1, 2 + NDOF)) / 100
                        ' Rows 9 to 16 carry midside nodes 5 to 8 of PlaneElement(1). They enter
                        ' the interpolation through the serendipity values even though they did
                        ' not help locate the end point.
                        U_Field(9, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) + 1, 1 + NDOF)) / 100
                        U_Field(10, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) + 1, 2 + NDOF)) / 100
                        U_Field(11, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) + 1, 1 + NDOF)) / 100
                        U_Field(12, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) + 1, 2 + NDOF)) / 100
                        U_Field(13, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(7) + 1, 1 + NDOF)) / 100
                        U_Field(14, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(7) + 1, 2 + NDOF)) / 100
                        U_Field(15, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(8) + 1, 1 + NDOF)) / 100
                        U_Field(16, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(8) + 1, 2 + NDOF)) / 100
                        ' PlaneElement(2) starts at row 17, which lines up with the first end-2
                        ' column of PED_Field rows 3 and 4.
                        U_Field(17, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 1 + NDOF)) / 100
                        U_Field(18, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) + 1, 2 + NDOF)) / 100
                        U_Field(19, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 1 + NDOF)) / 100
                        U_Field(20, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) + 1, 2 + NDOF)) / 100
                        U_Field(21, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 1 + NDOF)) / 100
                        U_Field(22, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) + 1, 2 + NDOF)) / 100
                        U_Field(23, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 1 + NDOF)) / 100
                        U_Field(24, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) + 1, 2 + NDOF)) / 100
                        U_Field(25, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) + 1, 1 + NDOF)) / 100
                        U_Field(26, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) + 1, 2 + NDOF)) / 100
                        U_Field(27, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) + 1, 1 + NDOF)) / 100
                        U_Field(28, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) + 1, 2 + NDOF)) / 100
                        U_Field(29, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(7) + 1, 1 + NDOF)) / 100
                        U_Field(30, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(7) + 1, 2 + NDOF)) / 100
                        U_Field(31, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(8) + 1, 1 + NDOF)) / 100
                        U_Field(32, 1) = NumericConverter.FromDouble(ModelData.MatrixB(ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(8) + 1, 2 + NDOF)) / 100

                        ' The forces follow the same 32-entry node order as U_Field and are used
                        ' without scaling.
                        G_Field(1, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1) - 1)
                        G_Field(2, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(1))
                        G_Field(3, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2) - 1)
                        G_Field(4, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(2))
                        G_Field(5, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3) - 1)
                        G_Field(6, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(3))
                        G_Field(7, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4) - 1)
                        G_Field(8, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(4))
                        G_Field(9, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5) - 1)
                        G_Field(10, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(5))
                        G_Field(11, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6) - 1)
                        G_Field(12, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(6))
                        G_Field(13, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(7) - 1)
                        G_Field(14, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(7))
                        G_Field(15, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(8) - 1)
                        G_Field(16, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(1)).Nodes(8))
                        ' Entries 17 to 32 come from the eight nodes of PlaneElement(2).
                        G_Field(17, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1) - 1)
                        G_Field(18, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(1))
                        G_Field(19, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2) - 1)
                        G_Field(20, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(2))
                        G_Field(21, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3) - 1)
                        G_Field(22, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(3))
                        G_Field(23, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4) - 1)
                        G_Field(24, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(4))
                        G_Field(25, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5) - 1)
                        G_Field(26, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(5))
                        G_Field(27, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6) - 1)
                        G_Field(28, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(6))
                        G_Field(29, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(7) - 1)
                        G_Field(30, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(7))
                        G_Field(31, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(8) - 1)
                        G_Field(32, 1) = nodalForces(2 * ModelData.Elements(ModelData.BoltElements(k).PlaneElement(2)).Nodes(8))

                        ' All three sizes are set before each call, so values left by an earlier
                        ' bolt or case never reach MultiplyMatrices.
                        lay = 4
                        NodeElm = 32
                        PEd = 1
                        ' Stress_vectorPF receives x1, y1, x2 and y2 interpolated from up to
                        ' sixteen displacements per end.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, U_Field, Stress_vectorPF, lay, NodeElm, PEd)
                        PEd = 4
                        NodeElm = 32
                        lay = 1
                        ' Stress_vectorMF gets the forces interpolated with the same serendipity
                        ' weights.
                        Call FiniteElementMath.MultiplyMatrices(PED_Field, G_Field, Stress_vectorMF, PEd, NodeElm, lay)
                        ' The dispatch on phase is the same in all four cases.
                        If phase = 1 Then
                            Call ComputeBeamEndForces(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results)
                        Else
                            Call ApplyBeamReactions(Stress_vectorPF, stage, k, NNmax, Stress_vectorMF, results, previousResults)
                        End If
                        ' -------------------------------------------------------------
                    End If
            End Select
        Next
    End Sub
End Module
