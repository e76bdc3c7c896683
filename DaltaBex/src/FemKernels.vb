''' <summary>
''' Assembles the finite element system for a plane model: element matrices and load vectors are
''' gathered into either a banded matrix (AssembleStiffness) or a skyline vector
''' (BuildGlobalSystem), and penalty terms then fix prescribed values. SolverState.Mode selects the
''' element family and so the nodes and degrees of freedom per element, while ModelData supplies
''' nodes, elements, springs and prescribed values. On the skyline path the order of steps matters:
''' BuildGlobalSystem fills the equation number rows, calls ComputeColumnHeights, turns the heights
''' into diagonal addresses, and only then lets MatrixBuilder add entries. AccumulateStageLoads,
''' ApplySupportPenalties and AccumulateNodeValues index Stiff through MaxA, so they need those
''' addresses in place. Bolt, geosynthetic and liner connectivity is kept in SolverState.Grid,
''' Lookup and Table between the two passes.
''' </summary>
Module FemKernels

    ''' <summary>
    ''' Builds the banded global matrix Fp, where row NR holds the diagonal in column 1 and the
    ''' entry for equation NC in column NC - NR + 1, so only the diagonal and the entries to its
    ''' right within NBAND columns are kept. For each element it fills Fe and row Mel of MA, gets SM
    ''' from FiniteElementMath.BuildElementMatrices and adds it into Fp. When IFLAG is True it also
    ''' subtracts body force terms from Fa. Fa is never cleared here, so the caller supplies its
    ''' starting values.
    ''' </summary>
    Public Sub AssembleStiffness(ByRef NDOF As Short, ByRef Nsteps As Short, ByRef NEL As Integer, ByRef NEQ As Integer,
                                 ByRef NBAND As Integer, ByRef Fp As Double(,), ByRef Fa As Double(), ByRef MA As Integer(,),
                                 ByRef EQNO_X As Integer(), ByRef EQNO_Y As Integer(), ByRef IFLAG As Boolean, ByRef PMT As Double(,,),
                                 ByRef IL As Short)
        Dim I As Integer, J As Integer, Mel As Integer, NR As Integer, NC As Integer
        Dim NDeg As Short, NNodes As Short
        ' SM is the element matrix, SVel the element load vector and Fe the node coordinates, with
        ' x in column 1 and y in column 2.
        Dim SM As Double(,), SVel As Double(), Fe As Double(,)
        ' Mode picks the element family: 1 has 3 nodes, 2 has 6, 3 has 4 and 4 has 8, each with
        ' two degrees of freedom per node. Arrays are sized one larger than used because every
        ' loop starts at index 1. Any other Mode leaves SM, SVel and Fe unallocated.
        Select Case SolverState.Mode
            Case 1
                NDeg = 6
                NNodes = 3
                SM = New Double(6, 6) {}
                SVel = New Double(6) {}
                Fe = New Double(3, 2) {}
            Case 2
                NDeg = 12
                NNodes = 6
                SM = New Double(12, 12) {}
                SVel = New Double(12) {}
                Fe = New Double(6, 2) {}
            Case 3
                NDeg = 8
                NNodes = 4
                SM = New Double(8, 8) {}
                SVel = New Double(8) {}
                Fe = New Double(4, 2) {}
            Case 4
                NDeg = 16
                NNodes = 8
                SM = New Double(16, 16) {}
                SVel = New Double(16) {}
                Fe = New Double(8, 2) {}
        End Select

        ' Fp is cleared in full on each call, so a repeated assembly does not add onto an earlier
        ' matrix.
        For I = 1 To NEQ
            For J = 1 To NBAND
                Fp(I, J) = 0
            Next J
        Next I

        ' Progress events report the element count as the maximum and the current element number
        ' as the value.
        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1MaxChanged(NEL)
        For Mel = 1 To NEL
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1ValChanged(Mel)
            For I = 1 To NNodes
                Fe(I, 1) = ModelData.Nodes(ModelData.Elements(Mel).Nodes(I)).XCoordinate
                Fe(I, 2) = ModelData.Nodes(ModelData.Elements(Mel).Nodes(I)).YCoordinate
                MA(Mel, 2 * I - 1) = EQNO_X(ModelData.Elements(Mel).Nodes(I))
                MA(Mel, 2 * I) = EQNO_Y(ModelData.Elements(Mel).Nodes(I))
            Next I

            ' Rows 1 to 3 of Matrix for the element's material type are passed as material values;
            ' the element matrix comes back in SM.
            Call FiniteElementMath.BuildElementMatrices(SolverState.Mode, NDOF, Mel, Nsteps, Fe,
                                                        SolverState.Matrix(1, ModelData.Elements(Mel).MaterialType),
                                                        SolverState.Matrix(2, ModelData.Elements(Mel).MaterialType),
                                                        SolverState.Matrix(3, ModelData.Elements(Mel).MaterialType), SM)

            'Assemble the element matrix into the banded structure matrix
            For I = 1 To NDeg
                For J = 1 To NDeg
                    NR = MA(Mel, I)
                    NC = MA(Mel, J)
                    ' A zero row equation leaves the J loop at once, so a fixed degree of freedom
                    ' contributes no row at all.
                    If NR = 0 Then Exit For
                    ' Only entries on or to the right of the diagonal are kept, and a zero column
                    ' equation is dropped.
                    If Not (NC = 0 Or NC < NR) Then
                        ' Column NC - NR + 1 is the distance from the diagonal plus one: NR = 5
                        ' and NC = 7 go to Fp(5, 3), while NR = NC = 5 goes to Fp(5, 1). NBAND
                        ' must cover the widest equation spread within any element, or this index
                        ' falls outside Fp.
                        Fp(NR, NC - NR + 1) = Fp(NR, NC - NR + 1) + SM(I, J)
                    End If
                Next J
            Next I

            ' With IFLAG True, AddBodyForceContributions fills SVel for the element. Each entry is
            ' scaled by rows 4 and 3 of Matrix for the material and subtracted from Fa at the
            ' matching equation, and fixed degrees of freedom are skipped.
            If IFLAG Then
                Call FiniteElementMath.AddBodyForceContributions(NDOF, Fe, SVel, IL)
                For I = 1 To NDeg
                    NR = MA(Mel, I)
                    If NR <> 0 Then
                        Fa(NR) = Fa(NR) - SVel(I) * SolverState.Matrix(4, ModelData.Elements(Mel).MaterialType) * SolverState.Matrix(3, ModelData.Elements(Mel).MaterialType)
                    End If
                Next I
            End If
        Next Mel
    End Sub

    ''' <summary>
    ''' Adds the XCoordinate and YCoordinate values of the first N springs to the diagonal of the
    ''' banded matrix, which is column 1 in the layout built by AssembleStiffness. Spring Name is
    ''' used directly as the node index into EQNO_X and EQNO_Y, whereas AccumulateStageLoads maps it
    ''' through ModelData.NodeNumbers first. No stage filter applies here.
    ''' </summary>
    Public Sub ApplyNodalLoads(ByRef N As Short, ByRef Stiff As Double(,), ByRef EQNO_X As Integer(), ByRef EQNO_Y As Integer())
        Dim NS, I As Short
        Dim XD As Double, YD As Double
        'Loop for number of springs.
        For I = 1 To N
            NS = ModelData.Springs(I).Name
            XD = ModelData.Springs(I).XCoordinate
            YD = ModelData.Springs(I).YCoordinate
            Stiff(EQNO_X(NS), 1) = Stiff(EQNO_X(NS), 1) + XD
            Stiff(EQNO_Y(NS), 1) = Stiff(EQNO_Y(NS), 1) + YD
        Next I
    End Sub

    ''' <summary>
    ''' Penalty method on the banded matrix. For each of the first N prescribed displacements, a
    ''' component whose text differs from resource string 19535 gets 1.0E+20 added to its diagonal,
    ''' and VAL gets the enlarged diagonal times the prescribed value. The huge diagonal dominates
    ''' its row, so the solved value ends close to the prescribed one.
    ''' </summary>
    Public Sub ApplyBoundaryPenalties(ByRef N As Short, ByRef MA As Double(,), ByRef EQNO_X() As Integer, ByRef EQNO_Y() As Integer, ByRef VAL() As Double)
        Dim NS, I As Short
        'Loop for number of boundaries.
        For I = 1 To N
            NS = ModelData.PrescribedDisplacements(I).Name
            If ModelData.PrescribedDisplacements(I).X <> ResourceStrings.GetString(19535) Then
                MA(EQNO_X(NS), 1) = MA(EQNO_X(NS), 1) + 1.0E+20
                Dim Value As Double = CDbl(ModelData.PrescribedDisplacements(I).X)
                ' Example: a diagonal of 2.0E+5 becomes about 1.0E+20, and a prescribed 0.01 adds
                ' about 1.0E+18 to VAL, so that row solves to about 0.01. The text must convert
                ' with CDbl, otherwise an InvalidCastException ends the loop after the diagonal
                ' was already raised.
                VAL(EQNO_X(NS)) = VAL(EQNO_X(NS)) + MA(EQNO_X(NS), 1) * Value
            End If
            ' The Y component is tested and fixed on its own, so a node can be held in one
            ' direction only.
            If ModelData.PrescribedDisplacements(I).Y <> ResourceStrings.GetString(19535) Then
                MA(EQNO_Y(NS), 1) = MA(EQNO_Y(NS), 1) + 1.0E+20
                Dim ValueY As Double = CDbl(ModelData.PrescribedDisplacements(I).Y)
                VAL(EQNO_Y(NS)) = VAL(EQNO_Y(NS)) + MA(EQNO_Y(NS), 1) * ValueY
            End If
        Next I

    End Sub

    ''' <summary>
    ''' Builds the global matrix in skyline form: for each equation, Stiff holds its column from the
    ''' highest nonzero row down to the diagonal, and MaxA ends up holding the address of each
    ''' diagonal in Stiff. IFLAG False assembles two degrees of freedom per node with continuum,
    ''' bolt, geosynthetic and liner elements. IFLAG True assembles one degree of freedom per node
    ''' from the EQNO_X numbers only, with no gravity and no structural elements. Elements come from
    ''' ModelData.LocalElements, mapped to ModelData.Elements through GlobalName.
    ''' </summary>
    Public Sub BuildGlobalSystem(ByRef NDOF As Short, ByRef Nsteps As Short, ByRef NEL As Integer, ByRef NEQ As Integer,
                                 ByRef Stiff As Double(), ByRef MaxA As Integer(), ByRef Fa As Double(), ByRef MA As Integer(,),
                                 ByRef EQNO_X As Integer(), ByRef EQNO_Y As Integer(), ByRef IFLAG As Boolean, ByRef IL As Short,
                                 Optional ByRef FLoad As Double(,) = Nothing)
        Dim I As Integer, Mel As Integer, NTOT As Integer, NR As Integer
        Dim NDeg As Short, NNodes As Short, IOPT As Short
        Dim SM As Double(,), SB As Double(,), SBeam As Double(,), SVel As Double(), Fe As Double(,)
        Dim SRod As Double(,), SLin As Double(,), Temp As Double()
        Dim NBolt As Short, KBolt As Short, NGeo As Short, NLin As Short

        ' NDeg is two per node on the IFLAG False path. IFLAG True cuts it to one per node and
        ' allocates only SM, so SB, SBeam and SVel stay Nothing on that path.
        Select Case SolverState.Mode
            Case 1
                NDeg = 6
                NNodes = 3
                Fe = New Double(3, 2) {}
                If IFLAG = False Then
                    SM = New Double(6, 6) {}
                    SB = New Double(6, 6) {}
                    SBeam = New Double(12, 12) {}
                    SVel = New Double(6) {}
                Else
                    NDeg = 3
                    SM = New Double(3, 3) {}
                End If
            Case 2
                NDeg = 12
                NNodes = 6
                Fe = New Double(6, 2) {}
                If IFLAG = False Then
                    SM = New Double(12, 12) {}
                    SB = New Double(12, 12) {}
                    SBeam = New Double(24, 24) {}
                    SVel = New Double(12) {}
                Else
                    NDeg = 6
                    SM = New Double(6, 6) {}
                End If
            Case 3
                NDeg = 8
                NNodes = 4
                Fe = New Double(4, 2) {}
                If IFLAG = False Then
                    SM = New Double(8, 8) {}
                    SB = New Double(8, 8) {}
                    SBeam = New Double(16, 16) {}
                    SVel = New Double(8) {}
                Else
                    NDeg = 4
                    SM = New Double(4, 4) {}
                End If
            Case 4
                NDeg = 16
                NNodes = 8
                Fe = New Double(8, 2) {}
                If IFLAG = False Then
                    SM = New Double(16, 16) {}
                    SB = New Double(16, 16) {}
                    SBeam = New Double(32, 32) {}
                    SVel = New Double(16) {}
                Else
                    NDeg = 8
                    SM = New Double(8, 8) {}
                End If
        End Select
        ' Temp holds one value per element node for the pore pressure loads.
        Temp = New Double(NNodes) {}

        ' MaxA first collects column heights, and an equation that no element touches stays at 0.
        For I = 1 To NEQ
            MaxA(I) = 0
        Next I

        ' First pass: only equation numbers and heights are gathered, with no matrices, so that
        ' Stiff can be sized before any entry is added. With IFLAG False, row Mel of MA is laid
        ' out as in AssembleStiffness; with IFLAG True it holds one equation per node, in column
        ' I.
        For Mel = 1 To NEL
            For I = 1 To NNodes
                If IFLAG = False Then
                    MA(Mel, 2 * I - 1) = EQNO_X(ModelData.LocalElements(Mel).Nodes(I))
                    MA(Mel, 2 * I) = EQNO_Y(ModelData.LocalElements(Mel).Nodes(I))
                Else
                    MA(Mel, I) = EQNO_X(ModelData.LocalElements(Mel).Nodes(I))
                End If
            Next I
            Call ComputeColumnHeights(MaxA, MA, NDeg, Mel)
        Next Mel

        'Bolt elements
        NBolt = 0
        ' Bolts are counted with the same ModelType and Stage tests used by the fill loop and by
        ' the stiffness loop further down, so the Grid row numbers agree across all three loops.
        For Mel = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(Mel).ModelType = ResourceStrings.GetString(19755) And ModelData.BoltElements(Mel).Stage <= IL Then
                NBolt = NBolt + 1
            End If
        Next Mel
        ' Grid gets one row per active bolt and one column per bolt degree of freedom: two plane
        ' elements, times the nodes per element, times two. ReDim without Preserve clears any
        ' earlier contents.
        Select Case SolverState.Mode
            Case 1
                ReDim SolverState.Grid(NBolt, 12)
            Case 2
                ReDim SolverState.Grid(NBolt + 1, 24)
            Case 3
                ReDim SolverState.Grid(NBolt + 1, 16)
            Case 4
                ReDim SolverState.Grid(NBolt + 1, 32)
        End Select
        ' Second pass: each bolt row lists the x and y equation numbers of the nodes of
        ' PlaneElement(1), then those of PlaneElement(2). Each global node is mapped to its local
        ' number through ModelData.NodeNumbers(...).LocalName.
        NBolt = 0
        For Mel = 1 To UBound(ModelData.BoltElements)
            If ModelData.BoltElements(Mel).ModelType = ResourceStrings.GetString(19755) And ModelData.BoltElements(Mel).Stage <= IL Then
                NBolt = NBolt + 1
                ' For Mode 1 the row has 12 entries: columns 1 to 6 come from the three nodes of
                ' the first plane element and columns 7 to 12 from the second.
                If SolverState.Mode = 1 Then
                    SolverState.Grid(NBolt, 1) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 2) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 3) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 4) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 5) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 6) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 7) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 8) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 9) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 10) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 11) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 12) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    Call ComputeColumnHeights(MaxA, SolverState.Grid, 12, NBolt)
                End If
                ' Mode 2 uses six nodes per plane element, 24 columns in all.
                If SolverState.Mode = 2 Then
                    SolverState.Grid(NBolt, 1) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 2) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 3) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 4) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 5) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 6) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 7) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 8) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 9) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 10) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 11) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 12) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 13) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 14) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 15) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 16) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 17) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 18) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 19) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 20) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 21) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 22) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 23) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 24) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(6)).LocalName)
                    Call ComputeColumnHeights(MaxA, SolverState.Grid, 24, NBolt)
                End If
                ' Mode 3 uses four nodes per plane element, 16 columns in all.
                If SolverState.Mode = 3 Then
                    SolverState.Grid(NBolt, 1) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 2) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 3) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 4) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 5) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 6) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 7) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 8) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 9) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 10) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 11) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 12) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 13) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 14) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 15) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 16) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    Call ComputeColumnHeights(MaxA, SolverState.Grid, 16, NBolt)
                End If
                ' Mode 4 uses eight nodes per plane element, 32 columns in all.
                If SolverState.Mode = 4 Then
                    SolverState.Grid(NBolt, 1) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 2) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 3) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 4) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 5) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 6) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 7) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 8) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 9) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 10) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 11) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 12) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 13) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(7)).LocalName)
                    SolverState.Grid(NBolt, 14) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(7)).LocalName)
                    SolverState.Grid(NBolt, 15) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(8)).LocalName)
                    SolverState.Grid(NBolt, 16) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(1)).Nodes(8)).LocalName)
                    SolverState.Grid(NBolt, 17) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 18) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(1)).LocalName)
                    SolverState.Grid(NBolt, 19) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 20) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(2)).LocalName)
                    SolverState.Grid(NBolt, 21) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 22) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(3)).LocalName)
                    SolverState.Grid(NBolt, 23) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 24) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(4)).LocalName)
                    SolverState.Grid(NBolt, 25) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 26) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(5)).LocalName)
                    SolverState.Grid(NBolt, 27) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 28) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(6)).LocalName)
                    SolverState.Grid(NBolt, 29) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(7)).LocalName)
                    SolverState.Grid(NBolt, 30) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(7)).LocalName)
                    SolverState.Grid(NBolt, 31) = EQNO_X(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(8)).LocalName)
                    SolverState.Grid(NBolt, 32) = EQNO_Y(ModelData.NodeNumbers(ModelData.Elements(ModelData.BoltElements(Mel).PlaneElement(2)).Nodes(8)).LocalName)
                    Call ComputeColumnHeights(MaxA, SolverState.Grid, 32, NBolt)
                End If
            End If
        Next Mel

        'Geosynthetic elements
        NGeo = 0
        For Mel = 1 To UBound(ModelData.GeosyntheticElements)
            If ModelData.GeosyntheticElements(Mel).Stage <= IL Then
                NGeo = NGeo + 1
            End If
        Next Mel
        ReDim SolverState.Lookup(NGeo, 4)
        NGeo = 0
        For Mel = 1 To UBound(ModelData.GeosyntheticElements)
            If ModelData.GeosyntheticElements(Mel).Stage <= IL Then
                NGeo = NGeo + 1
                For I = 1 To 2
                    ' A zero equation number is stored as zero, so ComputeColumnHeights and
                    ' MatrixBuilder skip that degree of freedom.
                    If EQNO_X(ModelData.NodeNumbers(ModelData.GeosyntheticElements(Mel).Nodes(I)).LocalName) = 0 Then
                        SolverState.Lookup(NGeo, 2 * I - 1) = 0
                    Else
                        SolverState.Lookup(NGeo, 2 * I - 1) = EQNO_X(ModelData.NodeNumbers(ModelData.GeosyntheticElements(Mel).Nodes(I)).LocalName)
                    End If
                    If EQNO_Y(ModelData.NodeNumbers(ModelData.GeosyntheticElements(Mel).Nodes(I)).LocalName) = 0 Then
                        SolverState.Lookup(NGeo, 2 * I) = 0
                    Else
                        SolverState.Lookup(NGeo, 2 * I) = EQNO_Y(ModelData.NodeNumbers(ModelData.GeosyntheticElements(Mel).Nodes(I)).LocalName)
                    End If
                Next I
                Call ComputeColumnHeights(MaxA, SolverState.Lookup, 4, NGeo)
            End If
        Next Mel

        'Liner elements
        NLin = 0
        ' Liner rows take six columns, three per liner node, read from SolverState.Buffer, Weights
        ' and Offsets at the node's LNodes entry. ComputeColumnHeights and MatrixBuilder then use
        ' these values as equation numbers and skip zeros.
        For Mel = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(Mel).Stage <= IL Then
                NLin = NLin + 1
            End If
        Next Mel
        ReDim SolverState.Table(NLin, 6)
        NLin = 0
        For Mel = 1 To UBound(ModelData.LinerElements)
            If ModelData.LinerElements(Mel).Stage <= IL Then
                NLin = NLin + 1
                For I = 1 To 2
                    SolverState.Table(NLin, 3 * I - 2) = SolverState.Buffer(ModelData.LinerElements(Mel).LNodes(I))
                    SolverState.Table(NLin, 3 * I - 1) = SolverState.Weights(ModelData.LinerElements(Mel).LNodes(I))
                    SolverState.Table(NLin, 3 * I) = SolverState.Offsets(ModelData.LinerElements(Mel).LNodes(I))
                Next I
                Call ComputeColumnHeights(MaxA, SolverState.Table, 6, NLin)
            End If
        Next Mel

        'Diagonal addresses of the skyline matrix
        For I = 2 To NEQ
            ' A running sum turns heights into addresses: heights 1, 2, 2 for equations 1 to 3
            ' become 1, 3, 5, so column 2 occupies Stiff(2) to Stiff(3) and its diagonal is
            ' Stiff(3). MaxA(1) keeps its own height.
            MaxA(I) = MaxA(I) + MaxA(I - 1)
        Next I
        ' NTOT, the last diagonal address, is the total number of stored entries. Stiff is
        ' replaced by a new array of that size, so any earlier contents are discarded.
        NTOT = MaxA(NEQ)
        Stiff = New Double(NTOT) {}
        For I = 1 To NTOT
            Stiff(I) = 0
        Next I

        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1MaxChanged(NEL)
        ' Second pass over LocalElements in the same order as the first, so row Mel of MA belongs
        ' to the element whose matrix is being assembled.
        For Mel = 1 To NEL
            DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1ValChanged(Mel)
            For I = 1 To NNodes
                Fe(I, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I)).XCoordinate
                Fe(I, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I)).YCoordinate
            Next I
            ' On the IFLAG False path, SM is the BuildElementMatrices result plus SB from
            ' ElementShapeFunctions.AssembleElements for stage IL, summed in place by
            ' AddMatrixBlock. On the IFLAG True path, ElementMatrixAssembler.AssembleElement fills
            ' SM with IOPT set to 1.
            If IFLAG = False Then
                Call FiniteElementMath.BuildElementMatrices(SolverState.Mode, NDOF, ModelData.LocalElements(Mel).GlobalName, Nsteps, Fe,
                                                            SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType),
                                                            SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType),
                                                            SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType), SM)
                Call ElementShapeFunctions.AssembleElements(ModelData.LocalElements(Mel).GlobalName, SB, IL)
                Call AddMatrixBlock(NDeg, SM, SB)
            Else
                IOPT = 1
                Call ElementMatrixAssembler.AssembleElement(SolverState.Mode, NDOF, ModelData.LocalElements(Mel).GlobalName, Fe, SM, IOPT)
            End If
            ' MatrixBuilder relies on MaxA already holding diagonal addresses, which the loop
            ' above provides.
            Call MatrixBuilder(Stiff, SM, MA, MaxA, NDeg, Mel)

            ' Gravity is skipped for stage 1 when SolverState.GeoStaticStress is 2. Otherwise it is added
            ' only for elements whose region entry for this stage equals resource string 20184
            ' after UCase, and only when IFLAG is False.
            If Not (SolverState.GeoStaticStress = 2 And IL = 1) Then
                If UCase(ModelData.GravitationalLoads(IL).Region(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).RegionType)) = ResourceStrings.GetString(20184) And Not IFLAG Then
                    Call FiniteElementMath.AddBodyForceContributions(NDOF, Fe, SVel, IL)
                    For I = 1 To NDeg
                        NR = MA(Mel, I)
                        If NR <> 0 Then
                            Fa(NR) = Fa(NR) - SVel(I) * SolverState.Matrix(4, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType) * SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType)
                        End If
                    Next I
                End If
            End If

            ' Pore pressure loads apply only when SolverState.PorePressureEffect is set, and a
            ' WaterStrategy other than 1 or 2 adds nothing.
            If SolverState.PorePressureEffect Then
                Select Case ConfigState.WaterStrategy
                    Case 1
                        If ConfigState.WaterInfluence = 2 Then
                            For I = 1 To NNodes
                                ' Nodal values for the stage are read with the row set to node
                                ' number plus one. WaterInfluence 2 reads column 4 * IL - 1 of ResultGrid10,
                                ' so IL = 3 reads column 11. WaterInfluence 1 reads column IL of
                                ' ResultGrid16.
                                Temp(I) = NumericConverter.ToDoubleValue(ModelData.ResultGrid10(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I) + 1, 4 * IL - 1))
                            Next I
                        ElseIf ConfigState.WaterInfluence = 1 Then
                            For I = 1 To NNodes
                                Temp(I) = NumericConverter.ToDoubleValue(ModelData.ResultGrid16(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I) + 1, IL))
                            Next I
                        End If
                        ' WaterStrategy 1 turns the nodal values into an element vector and subtracts it
                        ' from Fa, scaled by Matrix(3) of the material.
                        Call FiniteElementMath.AssembleGlobalSystem(NDOF, Fe, Temp, SVel)
                        For I = 1 To NDeg
                            NR = MA(Mel, I)
                            If NR <> 0 Then
                                Fa(NR) = Fa(NR) - SVel(I) * SolverState.Matrix(3, ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).MaterialType)
                            End If
                        Next I
                    Case 2
                        If ConfigState.WaterInfluence = 2 Then
                            For I = 1 To NNodes
                                Temp(I) = NumericConverter.ToDoubleValue(ModelData.ResultGrid10(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I) + 1, 4 * IL - 1))
                            Next I
                        ElseIf ConfigState.WaterInfluence = 1 Then
                            For I = 1 To NNodes
                                Temp(I) = NumericConverter.ToDoubleValue(ModelData.ResultGrid16(ModelData.Elements(ModelData.LocalElements(Mel).GlobalName).Nodes(I) + 1, IL))
                            Next I
                        End If
                        ' WaterStrategy 2 accumulates into FLoad instead of Fa, so FLoad must be passed
                        ' whenever ConfigState.WaterStrategy is 2.
                        Call FiniteElementMath.AccumulateElementLoad(NDOF, Temp, FLoad, ModelData.LocalElements(Mel).GlobalName)
                End Select
            End If
        Next Mel

        ' Structural elements are added only on the IFLAG False path. KBolt, NGeo and NLin restart
        ' at 0 and use the same filters as the first pass, so each element finds its own row in
        ' Grid, Lookup or Table.
        If IFLAG = False Then
            KBolt = 0
            For Mel = 1 To UBound(ModelData.BoltElements)
                If ModelData.BoltElements(Mel).ModelType = ResourceStrings.GetString(19755) And ModelData.BoltElements(Mel).Stage <= IL Then
                    KBolt = KBolt + 1
                    ' Modes 1 and 3 build the bolt matrix with BuildTrussElement, and Modes 2 and
                    ' 4 with BeamGeometry.ComputeBeamGeometry. The size passed to MatrixBuilder
                    ' equals the Grid column count for that mode.
                    Select Case SolverState.Mode
                        Case 1
                            Call ElementShapeFunctions.BuildTrussElement(SBeam, Mel)
                            Call MatrixBuilder(Stiff, SBeam, SolverState.Grid, MaxA, 12, KBolt)
                        Case 2
                            Call BeamGeometry.ComputeBeamGeometry(SBeam, Mel)
                            Call MatrixBuilder(Stiff, SBeam, SolverState.Grid, MaxA, 24, KBolt)
                        Case 3
                            Call ElementShapeFunctions.BuildTrussElement(SBeam, Mel)
                            Call MatrixBuilder(Stiff, SBeam, SolverState.Grid, MaxA, 16, KBolt)
                        Case 4
                            Call BeamGeometry.ComputeBeamGeometry(SBeam, Mel)
                            Call MatrixBuilder(Stiff, SBeam, SolverState.Grid, MaxA, 32, KBolt)
                    End Select
                End If
            Next Mel

            NGeo = 0
            For Mel = 1 To UBound(ModelData.GeosyntheticElements)
                If ModelData.GeosyntheticElements(Mel).Stage <= IL Then
                    NGeo = NGeo + 1
                    ' SRod is allocated fresh for each element, so no entries from the previous
                    ' element carry over.
                    SRod = New Double(4, 4) {}
                    Call ElementShapeFunctions.BuildRodElement(SRod, Mel)
                    Call MatrixBuilder(Stiff, SRod, SolverState.Lookup, MaxA, 4, NGeo)
                End If
            Next Mel

            NLin = 0
            For Mel = 1 To UBound(ModelData.LinerElements)
                If ModelData.LinerElements(Mel).Stage <= IL Then
                    NLin = NLin + 1
                    ' SLin is allocated fresh for each liner for the same reason, and its size 6
                    ' matches the Table column count.
                    SLin = New Double(6, 6) {}
                    Call ElementShapeFunctions.BuildElementMatrix(Mel, SLin)
                    Call MatrixBuilder(Stiff, SLin, SolverState.Table, MaxA, 6, NLin)
                End If
            Next Mel
        End If
    End Sub

    ''' <summary>
    ''' Raises MaxA for each equation in element row Mel to the column height that row needs. For a
    ''' nonzero equation NR, the height is NR minus the smallest nonzero equation in the row, plus
    ''' one, and never below 1. Example: equations 4, 7, 0, 9 give height 1 for equation 4, height 4
    ''' for 7 and height 6 for 9, since column 9 must reach up to row 4. Zero entries neither get a
    ''' height nor affect one. Repeated calls keep the largest height seen.
    ''' </summary>
    Public Sub ComputeColumnHeights(ByRef MaxA As Integer(), ByRef MA As Integer(,), ByRef NDeg As Integer, ByRef Mel As Integer)
        Dim I As Short, J As Short
        Dim NR As Integer, KH As Integer, IH As Integer
        For I = 1 To NDeg
            KH = 1
            If MA(Mel, I) <> 0 Then
                For J = 1 To NDeg
                    If MA(Mel, J) <> 0 Then
                        IH = MA(Mel, I) - MA(Mel, J) + 1
                        If IH > KH Then KH = IH
                    End If
                Next J
                NR = MA(Mel, I)
                If KH > MaxA(NR) Then MaxA(NR) = KH
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Adds spring values to the skyline diagonal for springs active in stage NSTEP, meaning
    ''' StageStart &lt;= NSTEP &lt;= StageEnd. MaxA must already hold the diagonal addresses from
    ''' BuildGlobalSystem, so Stiff(MaxA(eq)) is the diagonal of equation eq. Spring Name is mapped
    ''' to the local node number through ModelData.NodeNumbers before the equation lookup.
    ''' </summary>
    Public Sub AccumulateStageLoads(ByRef N As Short, ByRef MaxA As Integer(), ByRef Stiff As Double(), ByRef EQNO_X As Integer(), ByRef EQNO_Y As Integer(), ByRef NSTEP As Short)
        Dim NS, I As Short
        Dim XD As Double, YD As Double
        For I = 1 To N
            If ModelData.Springs(I).StageStart <= NSTEP And ModelData.Springs(I).StageEnd >= NSTEP Then
                NS = ModelData.Springs(I).Name
                XD = ModelData.Springs(I).XCoordinate
                YD = ModelData.Springs(I).YCoordinate
                Stiff(MaxA(EQNO_X(ModelData.NodeNumbers(NS).LocalName))) = Stiff(MaxA(EQNO_X(ModelData.NodeNumbers(NS).LocalName))) + XD
                Stiff(MaxA(EQNO_Y(ModelData.NodeNumbers(NS).LocalName))) = Stiff(MaxA(EQNO_Y(ModelData.NodeNumbers(NS).LocalName))) + YD
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Skyline counterpart of ApplyBoundaryPenalties, limited to prescribed displacements active in
    ''' stage NSTEP. A component whose text differs from resource string 19983 gets 1.0E+20 added to
    ''' its diagonal, and Fa gets the enlarged diagonal times the prescribed value. Fa is added to
    ''' rather than set, so any load already in that entry stays but is swamped by the penalty term.
    ''' </summary>
    Public Sub ApplySupportPenalties(ByRef N As Integer, ByRef MaxA As Integer(), ByRef Stiff As Double(), ByRef EQNO_X As Integer(), ByRef EQNO_Y As Integer(), ByRef Fa As Double(), ByRef NSTEP As Integer)
        Dim NS, I As Short
        Dim XD As Double, YD As Double
        For I = 1 To N
            If ModelData.PrescribedDisplacements(I).StageStart <= NSTEP And ModelData.PrescribedDisplacements(I).StageEnd >= NSTEP Then
                NS = ModelData.PrescribedDisplacements(I).Name
                If ModelData.PrescribedDisplacements(I).X <> ResourceStrings.GetString(19983) Then
                    Stiff(MaxA(EQNO_X(ModelData.NodeNumbers(NS).LocalName))) = Stiff(MaxA(EQNO_X(ModelData.NodeNumbers(NS).LocalName))) + 1.0E+20
                    ' CDbl needs numeric text; text that fails to convert raises an
                    ' InvalidCastException after the diagonal has already been raised.
                    XD = CDbl(ModelData.PrescribedDisplacements(I).X)
                    Fa(EQNO_X(ModelData.NodeNumbers(NS).LocalName)) = Fa(EQNO_X(ModelData.NodeNumbers(NS).LocalName)) + Stiff(MaxA(EQNO_X(ModelData.NodeNumbers(NS).LocalName))) * XD
                End If
                If ModelData.PrescribedDisplacements(I).Y <> ResourceStrings.GetString(19983) Then
                    Stiff(MaxA(EQNO_Y(ModelData.NodeNumbers(NS).LocalName))) = Stiff(MaxA(EQNO_Y(ModelData.NodeNumbers(NS).LocalName))) + 1.0E+20
                    YD = CDbl(ModelData.PrescribedDisplacements(I).Y)
                    Fa(EQNO_Y(ModelData.NodeNumbers(NS).LocalName)) = Fa(EQNO_Y(ModelData.NodeNumbers(NS).LocalName)) + Stiff(MaxA(EQNO_Y(ModelData.NodeNumbers(NS).LocalName))) * YD
                End If
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Adds SB into SA entry by entry over rows and columns 1 to N. SA is changed in place, and SB
    ''' is not written.
    ''' </summary>
    Public Sub AddMatrixBlock(ByRef N As Integer, ByRef SA As Double(,), ByRef SB As Double(,))
        Dim I As Short, J As Short
        For I = 1 To N
            For J = 1 To N
                SA(I, J) = SA(I, J) + SB(I, J)
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Computes Y = A X for rows 1 to NR and columns 1 to NC. Y(I) is written after every term, so
    ''' it holds the full row sum once the J loop ends, and with NC = 0 no Y entry is written. A NaN
    ''' anywhere in X(1 to NC) raises an ArgumentException with resource string 20020 before the
    ''' first row is finished.
    ''' </summary>
    Public Sub MultiplyMatrixVector(ByRef A As Double(,), ByRef X As Double(), ByRef NR As Short, ByRef NC As Short, ByRef Y As Double())
        Dim I As Short, J As Short
        Dim Sum As Double
        For I = 1 To NR
            Sum = 0
            For J = 1 To NC
                If Double.IsNaN(X(J)) Then
                    Throw New ArgumentException(ResourceStrings.GetString(20020))
                End If
                Sum += A(I, J) * X(J)
                Y(I) = Sum
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' Adds element matrix SM into the skyline vector Stiff using equation row Mel of MA. A pair is
    ''' stored only when its row equation is at most the column equation NR, because the skyline
    ''' keeps each column from its top down to the diagonal; zero equations are skipped. Entry K =
    ''' MaxA(NR) - ND lies ND places before the diagonal. Example: MaxA(9) = 20 and row equation 4
    ''' give ND = 5 and K = 15, the top of a column of height 6. ComputeColumnHeights must have
    ''' covered this row first.
    ''' </summary>
    Public Sub MatrixBuilder(ByRef Stiff As Double(), ByRef SM As Double(,), ByRef MA As Integer(,), ByRef MaxA As Integer(), ByRef NDeg As Integer, ByRef Mel As Integer)
        Dim I As Short, J As Short
        Dim NR As Integer, ND As Integer, K As Integer
        'Assemble the element matrix into the skyline vector
        For I = 1 To NDeg
            NR = MA(Mel, I)
            If NR <> 0 Then
                For J = 1 To NDeg
                    If MA(Mel, J) <> 0 Then
                        ND = NR - MA(Mel, J)
                        If ND >= 0 Then
                            K = MaxA(NR) - ND
                            Stiff(K) = Stiff(K) + SM(I, J)
                        End If
                    End If
                Next J
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Penalty for fixed potentials active in stage NSTEP on a system with one degree of freedom
    ''' per node. 1.0E+20 is added to the diagonal of the node's equation from EQNO, and Fa gets the
    ''' enlarged diagonal times Val_Renamed. There is no skip test, so every active entry is
    ''' applied.
    ''' </summary>
    Public Sub AccumulateNodeValues(ByRef N As Integer, ByRef MaxA As Integer(), ByRef Stiff As Double(), ByRef EQNO As Integer(), ByRef Fa As Double(), ByRef NSTEP As Integer)
        Dim NS, I As Short
        Dim PV As Double
        For I = 1 To N
            If ModelData.FixedPotentials(I).StageStart <= NSTEP And ModelData.FixedPotentials(I).StageEnd >= NSTEP Then
                NS = ModelData.FixedPotentials(I).Name
                Stiff(MaxA(EQNO(ModelData.NodeNumbers(NS).LocalName))) = Stiff(MaxA(EQNO(ModelData.NodeNumbers(NS).LocalName))) + 1.0E+20
                PV = ModelData.FixedPotentials(I).Val_Renamed
                Fa(EQNO(ModelData.NodeNumbers(NS).LocalName)) = Fa(EQNO(ModelData.NodeNumbers(NS).LocalName)) + Stiff(MaxA(EQNO(ModelData.NodeNumbers(NS).LocalName))) * PV
            End If
        Next I
    End Sub
End Module
