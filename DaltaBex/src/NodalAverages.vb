''' <summary>
''' The first Sub averages extrapolated nodal forces and writes them into ResultGrid3 (FX) and
''' ResultGrid9 (FY). The second Sub extrapolates Gauss-point values from ResultGrid2 and
''' ResultGrid8 to the nodes.
''' </summary>
Module NodalAverages

    '********************************************************************************
    '* SUBROUTINE FORZE NODALI MEDIE
    '*
    '********************************************************************************
    Public Sub AverageNodalForces(ByRef Tipo As Short, ByRef Numero_Elementi As Integer, ByRef Tipo_Elemento As Short, Optional ByRef Fase As Short = 0)
        'DIMENSIONE ARRAY FORZE nodo (dipende dalla dimensione dell'elemento)
        Dim IncrementoRowColonnaF As Short 'Intero
        Dim DimP As Short 'Intero dimensione vettore spostamento nodale

        Dim Ie As Integer 'N° elemento
        Dim I1 As Integer 'N° nodo dell'elemento
        Dim J1 As Integer 'delta spostamento
        Dim N1 As Integer 'N° nodo
        Dim L1 As Short 'N° materiale

        ' A Tipo outside 1 to 3 leaves DimP at 0, so no component is processed below.
        Select Case Tipo
            'DIMENSIONI INCREMENTI VALIDE MODELLI MONO E BIFASE'
            Case 1
                DimP = 7
                ' Output blocks hold DimP-1 columns because component DimP-1 is dropped and
                ' component DimP moves into its slot. That is why the stride here is 6, while
                ' ComputeShapeFunctions reads with 7. Example: Tipo 1 with Tipo_Elemento 2 gives
                ' offset 6, so components 1 to 5 land in columns 7 to 11 and component 7 in column
                ' 12.
                IncrementoRowColonnaF = 6 * Tipo_Elemento - 6
            Case 2
                DimP = 7
                ' With AnalysisCode 8 or 10 the block also shifts by Fase. Example: Tipo_Elemento 2 gives
                ' offset 0 with Fase 0 and 6 with Fase 1. ComputeShapeFunctions applies the same
                ' shift with stride 7.
                If SolverState.AnalysisCode = 8 Or SolverState.AnalysisCode = 10 Then
                    IncrementoRowColonnaF = 6 * (Tipo_Elemento + Fase - 1) - 6
                Else
                    IncrementoRowColonnaF = 6 * Tipo_Elemento - 6
                End If
            Case 3
                DimP = 8
                IncrementoRowColonnaF = 7 * Tipo_Elemento - 7

        End Select

        'DICHIARO ARRAY FORZE X TIPO ELEMENTO
        Dim DimP1 As Short 'Intero
        Dim FX As Double(,)
        Dim FY As Double(,)


        ' DimP1 is the element's node count (3, 6, 4 or 8). It must equal NumeroNodi for the same
        ' Mode in ComputeShapeFunctions, which fills FX rows 1 to that count.
        Select Case SolverState.Mode
            Case 1
                DimP1 = 1 * 3
                ReDim FX(DimP1, DimP), FY(DimP1, DimP)
            Case 2
                DimP1 = 1 * 3 + 1 * 3
                ReDim FX(DimP1, DimP), FY(DimP1, DimP)
            Case 3
                DimP1 = 1 * 4
                ReDim FX(DimP1, DimP), FY(DimP1, DimP)
            Case 4
                DimP1 = 1 * 4 + 1 * 4
                ReDim FX(DimP1, DimP), FY(DimP1, DimP)

        End Select


        'DICHIARO ARRAY FORZA XY PER TERMICO
        Dim FXZT(,) As Short 'CONTATORE X TERMICO (N° nodo, N° materiale)
        Dim FFX(,,) As Double 'ARRAY FORZA (N° nodo, N° forza, N° materiale)
        Dim FFY(,,) As Double

        ' AverageInterfaces 2 allocates the thermal accumulators and AverageInterfaces 1 the mechanical ones. Any other
        ' value averages nothing and writes only the node labels.
        If ConfigState.AverageInterfaces = 2 Then
            ReDim FXZT(SolverState.NodeCount, UBound(ModelData.Materials))
            ReDim FFX(SolverState.NodeCount, DimP, UBound(ModelData.Materials)), FFY(SolverState.NodeCount, DimP, UBound(ModelData.Materials))

            For N1 = 1 To SolverState.NodeCount 'N°nodo
                For L1 = 1 To UBound(ModelData.Materials) 'N ° materiale
                    For J1 = 1 To DimP 'delta deformazione
                        FFX(N1, J1, L1) = 0
                        FFY(N1, J1, L1) = 0
                    Next J1
                    FXZT(N1, L1) = 0
                Next L1
            Next N1
        End If


        'DICHIARO CONTATORE PER IL SINGOLO NODO
        Dim FXZ() As Short 'CONTATORE X MECCANICO

        'DICHIARO ARRAY FORZA XY PER MONO O BIFASE
        Dim FFX2 As Double(,)
        Dim FFY2 As Double(,)

        If ConfigState.AverageInterfaces = 1 Then
            ReDim FXZ(SolverState.NodeCount)
            ReDim FFX2(SolverState.NodeCount, DimP), FFY2(SolverState.NodeCount, DimP)

            For N1 = 1 To SolverState.NodeCount 'N°nodo
                For J1 = 1 To DimP 'delta deformazione
                    FFX2(N1, J1) = 0
                    FFY2(N1, J1) = 0
                Next J1
            Next N1
        End If

        Dim K1 As Integer 'contatore node n
        K1 = 1

        '******************
        '* FOR ELEMENTI
        '******************
        For Ie = 1 To SolverState.ElementCount
            ' Only elements whose region is "Inside" for this stage add to the averages or get
            ' values written, but the others still use up their row block.
            If ModelData.Stages(Tipo_Elemento).Region(ModelData.Elements(Ie).RegionType) = "Inside" Then

                Select Case SolverState.Mode

                    ' Column 0 labels each row with the element number followed directly by the
                    ' node number, with no separator. Example: element 12 at node 3 gives "123".
                    Case 1
                        'SALVO I NODI DEL GAUSS ELEMENTO Ie
                        ModelData.ResultGrid3(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid3(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid3(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        'SALVO I NODI DEL GEOMETRICO ELEMENTO Ie
                        ModelData.ResultGrid9(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid9(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid9(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)

                    Case 2
                        'SALVO I NODI DEL GAUSS ELEMENTO Ie
                        ModelData.ResultGrid3(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid3(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid3(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid3(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)
                        ModelData.ResultGrid3(Ie + K1 + 4, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(5)
                        ModelData.ResultGrid3(Ie + K1 + 5, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(6)
                        'SALVO I NODI DEL GEOMETRICO ELEMENTO Ie
                        ModelData.ResultGrid9(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid9(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid9(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid9(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)
                        ModelData.ResultGrid9(Ie + K1 + 4, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(5)
                        ModelData.ResultGrid9(Ie + K1 + 5, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(6)

                    Case 3
                        'SALVO I NODI DEL GAUSS ELEMENTO Ie
                        ModelData.ResultGrid3(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid3(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid3(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid3(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)
                        'SALVO I NODI DEL GEOMETRICO ELEMENTO Ie
                        ModelData.ResultGrid9(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid9(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid9(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid9(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)

                    Case 4
                        'SALVO I NODI DEL GAUSS ELEMENTO Ie
                        ModelData.ResultGrid3(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid3(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid3(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid3(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)
                        ModelData.ResultGrid3(Ie + K1 + 4, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(5)
                        ModelData.ResultGrid3(Ie + K1 + 5, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(6)
                        ModelData.ResultGrid3(Ie + K1 + 6, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(7)
                        ModelData.ResultGrid3(Ie + K1 + 7, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(8)
                        'SALVO I NODI DEL GEOMETRICO ELEMENTO Ie
                        ModelData.ResultGrid9(Ie + K1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(1)
                        ModelData.ResultGrid9(Ie + K1 + 1, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(2)
                        ModelData.ResultGrid9(Ie + K1 + 2, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(3)
                        ModelData.ResultGrid9(Ie + K1 + 3, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(4)
                        ModelData.ResultGrid9(Ie + K1 + 4, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(5)
                        ModelData.ResultGrid9(Ie + K1 + 5, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(6)
                        ModelData.ResultGrid9(Ie + K1 + 6, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(7)
                        ModelData.ResultGrid9(Ie + K1 + 7, 0) = Ie & "" & ModelData.Elements(Ie).Nodes(8)
                End Select

                ' Ie= n° Elemento del modello
                ComputeShapeFunctions(Tipo, Numero_Elementi, Ie, FX, FY, Tipo_Elemento, Fase)

                'PER MONO O BIFASE riempio array forze nodo'
                If ConfigState.AverageInterfaces = 1 Then 'per Meccanico'
                    For I1 = 1 To DimP1 'I1= N° nodo

                        N1 = ModelData.Elements(Ie).Nodes(I1)
                        For J1 = 1 To DimP 'delta spostamento

                            ' Component DimP-1 is never summed, averaged or written, so it stays 0
                            ' in every accumulator.
                            If J1 <> DimP - 1 Then
                                FFX2(N1, J1) = FFX2(N1, J1) + FX(I1, J1)
                                FFY2(N1, J1) = FFY2(N1, J1) + FY(I1, J1)

                            End If
                        Next J1

                        ' The count rises once per element touching the node, not once per
                        ' component. The result is a plain mean, not weighted by element size. A
                        ' Short counter allows at most 32767 contributions per node.
                        FXZ(N1) = FXZ(N1) + 1 'CONTATORE'

                    Next I1

                End If

                'PER TERMICO riempio array forze nodo x materiale
                If ConfigState.AverageInterfaces = 2 Then 'PER TERMICO riempio array forze nodo x materiale'
                    For I1 = 1 To DimP1 'I1= N° nodo

                        N1 = ModelData.Elements(Ie).Nodes(I1)
                        For J1 = 1 To DimP 'delta deformazione

                            If J1 <> DimP - 1 Then
                                FFX(N1, J1, ModelData.Elements(Ie).MaterialType) = FFX(N1, J1, ModelData.Elements(Ie).MaterialType) + FX(I1, J1)
                                FFY(N1, J1, ModelData.Elements(Ie).MaterialType) = FFY(N1, J1, ModelData.Elements(Ie).MaterialType) + FY(I1, J1)

                            End If
                        Next J1

                        ' Counts are kept per node and material, so where two materials meet, each
                        ' side gets its own average.
                        FXZT(N1, ModelData.Elements(Ie).MaterialType) = FXZT(N1, ModelData.Elements(Ie).MaterialType) + 1 'CONTATORE'

                    Next I1

                End If

            End If

            ' K1 advances for every element, inside or not, so each element keeps a fixed block of
            ' DimP1 rows starting at row (Ie-1)*DimP1+2. Example with 3 nodes: element 1 uses rows
            ' 2 to 4, element 2 rows 5 to 7. Both save loops must advance K1 the same way.
            K1 = K1 + DimP1 - 1

        Next Ie

        '******************
        '* END FOR ELEMENTI
        '******************
        '*** CALCOLO FORZE x TERMICO***
        '************************
        'DIVIDERE OGNI VALORE del ARRAY X CONTATORE x PER TERMICO
        '************************
        If ConfigState.AverageInterfaces = 2 Then 'PER TERMICO '' DIVIDERE OGNI VALORE del ARRAY X CONTATORE
            For N1 = 1 To SolverState.NodeCount 'N°nodo

                For L1 = 1 To UBound(ModelData.Materials) 'N ° materiale

                    For J1 = 1 To DimP 'delta deformazione

                        If J1 <> DimP - 1 Then
                            ' A node and material pair that no Inside element touches has count 0.
                            ' VB / is floating division, so those entries become NaN (0/0) and no
                            ' exception is raised. The save loop reads only the material of the
                            ' element owning each row.
                            FFX(N1, J1, L1) = FFX(N1, J1, L1) / FXZT(N1, L1)
                            FFY(N1, J1, L1) = FFY(N1, J1, L1) / FXZT(N1, L1)

                        End If
                    Next J1
                Next L1
            Next N1
        End If

        '**************************************
        '*** CALCOLO FORZE x MECCANICO ***
        '**************************************
        'DIVIDERE OGNI VALORE del ARRAY X CONTATORE x PER MECCANICO
        '************************
        If ConfigState.AverageInterfaces = 1 Then 'PER MECCANICO' ''DIVIDERE OGNI VALORE del ARRAY X CONTATORE
            For N1 = 1 To SolverState.NodeCount 'N°nodo

                For J1 = 1 To DimP 'delta deformazione

                    If J1 <> DimP - 1 Then
                        ' Nodes that no Inside element touches divide 0 by 0 and become NaN. Only
                        ' nodes of Inside elements are read back below.
                        FFX2(N1, J1) = FFX2(N1, J1) / FXZ(N1)
                        FFY2(N1, J1) = FFY2(N1, J1) / FXZ(N1)

                    End If
                Next J1
            Next N1
        End If
        '*********************************
        '***   SALVARE FORZE POSTPROCESSOR***
        '********************************
        'SALVA VALORI FORZE X TERMICO----------------'
        If ConfigState.AverageInterfaces = 2 Then 'PER TERMICO' 'SALVA VALORI FORZE'
            K1 = 1
            For Ie = 1 To SolverState.ElementCount
                If ModelData.Stages(Tipo_Elemento).Region(ModelData.Elements(Ie).RegionType) = "Inside" Then
                    For J1 = 1 To DimP 'delta spostamento

                        If J1 <> DimP - 1 Then
                            For I1 = 0 To DimP1 - 1 'I1= N° nodo - 1

                                ' Component DimP is written one column lower, into the slot left
                                ' by DimP-1, so the block is packed. Example: DimP 8 with offset 7
                                ' writes columns 8 to 13, then 14.
                                If J1 <> DimP Then
                                    ModelData.ResultGrid3(Ie + K1 + I1, J1 + IncrementoRowColonnaF) = FFX(ModelData.Elements(Ie).Nodes(I1 + 1), J1, ModelData.Elements(Ie).MaterialType)
                                    ModelData.ResultGrid9(Ie + K1 + I1, J1 + IncrementoRowColonnaF) = FFY(ModelData.Elements(Ie).Nodes(I1 + 1), J1, ModelData.Elements(Ie).MaterialType)

                                Else
                                    ModelData.ResultGrid3(Ie + K1 + I1, J1 - 1 + IncrementoRowColonnaF) = FFX(ModelData.Elements(Ie).Nodes(I1 + 1), J1, ModelData.Elements(Ie).MaterialType)
                                    ModelData.ResultGrid9(Ie + K1 + I1, J1 - 1 + IncrementoRowColonnaF) = FFY(ModelData.Elements(Ie).Nodes(I1 + 1), J1, ModelData.Elements(Ie).MaterialType)
                                End If
                            Next I1
                        End If
                    Next J1
                End If
                ' This step must match the accumulation loop so values land on the rows labelled
                ' in column 0.
                K1 = K1 + DimP1 - 1
            Next Ie
        End If

        'SALVA VALORI FORZE X MECCANICO----------------'
        If ConfigState.AverageInterfaces = 1 Then 'PER MECCANICO' 'SALVA VALORI FORZE'
            K1 = 1
            For Ie = 1 To SolverState.ElementCount
                If ModelData.Stages(Tipo_Elemento).Region(ModelData.Elements(Ie).RegionType) = "Inside" Then
                    For J1 = 1 To DimP 'delta spostamento

                        If J1 <> DimP - 1 Then
                            For I1 = 0 To DimP1 - 1 'I1= N° nodo - 1

                                If J1 <> DimP Then
                                    ModelData.ResultGrid3(Ie + K1 + I1, J1 + IncrementoRowColonnaF) = FFX2(ModelData.Elements(Ie).Nodes(I1 + 1), J1)
                                    ModelData.ResultGrid9(Ie + K1 + I1, J1 + IncrementoRowColonnaF) = FFY2(ModelData.Elements(Ie).Nodes(I1 + 1), J1)

                                Else
                                    ModelData.ResultGrid3(Ie + K1 + I1, J1 - 1 + IncrementoRowColonnaF) = FFX2(ModelData.Elements(Ie).Nodes(I1 + 1), J1)
                                    ModelData.ResultGrid9(Ie + K1 + I1, J1 - 1 + IncrementoRowColonnaF) = FFY2(ModelData.Elements(Ie).Nodes(I1 + 1), J1)
                                End If
                            Next I1
                        End If
                    Next J1
                End If
                K1 = K1 + DimP1 - 1
            Next Ie
        End If

        Return
    End Sub

    '********************************************************************************
    '* SUBROUTINE ESTRAPOLAZIONE AI NODI DEI VALORI NEI PUNTI DI GAUSS
    '*
    '********************************************************************************
    Public Sub ComputeShapeFunctions(ByRef Tipo As Integer, ByRef Numero_Elementi As Integer, ByRef Elemento As Integer, ByRef FX As Double(,), ByRef FY As Double(,), ByRef Tipo_Elemento As Integer, Optional ByRef Fase As Integer = 0)

        'FUNZIONI DI FORMA DEI NODI DI VERTICE
        Dim N1 As Double
        Dim N2 As Double
        Dim N3 As Double
        Dim N4 As Double

        Dim Riga As Integer 'riga del primo punto di Gauss dell'elemento
        Dim FXGauss As Double(,) 'valori nei punti di Gauss
        Dim FYGauss As Double(,)

        Dim I1 As Integer 'N° nodo / punto di Gauss
        Dim J1 As Short 'delta spostamento
        Dim DimP As Short 'Intero dimensione vettore spostamento nodale
        Dim NumeroGauss As Short 'Intero quantita' punti di Gauss
        Dim NumeroNodi As Short 'Intero quantita' nodi
        Dim IncrementoRowColonnaF As Short 'Intero

        'COORDINATE DEI NODI NEL RIFERIMENTO DEI PUNTI DI GAUSS
        Dim Zeta(8) As Double
        Dim Psi(8) As Double

        Select Case Tipo
            Case 1
                DimP = 7
                ' Input blocks keep all DimP columns, so the stride is one more than the output
                ' stride in AverageNodalForces. Example: Tipo 3 with Tipo_Elemento 2 gives offset 8
                ' and reads columns 9 to 16, skipping 15.
                IncrementoRowColonnaF = 7 * Tipo_Elemento - 7
            Case 2
                DimP = 7
                If SolverState.AnalysisCode = 8 Or SolverState.AnalysisCode = 10 Then
                    IncrementoRowColonnaF = 7 * (Tipo_Elemento + Fase - 1) - 7
                Else
                    IncrementoRowColonnaF = 7 * Tipo_Elemento - 7
                End If
            Case 3
                DimP = 8
                IncrementoRowColonnaF = 8 * Tipo_Elemento - 8
        End Select

        ' Numero_Elementi is used only for progress reporting.
        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1MaxChanged(Numero_Elementi)

        Select Case SolverState.Mode
            Case 1
                NumeroGauss = 1
                NumeroNodi = 3
                ' One row per element here, and element E is read from row E+1.
                Riga = Elemento - 1 + 1
                ReDim FXGauss(NumeroGauss, DimP), FYGauss(NumeroGauss, DimP)
            Case 2
                NumeroGauss = 3
                NumeroNodi = 6
                ' Riga is the row just before the element's first Gauss point. Example: element 3
                ' has Riga 9 and reads rows 10 to 12, and element 4 reads rows 14 to 16. Rows 1,
                ' 5, 9 and so on are never read.
                Riga = (Elemento - 1) * 4 + 1
                ReDim FXGauss(NumeroGauss, DimP), FYGauss(NumeroGauss, DimP)
            Case 3
                NumeroGauss = 4
                NumeroNodi = 4
                ' With 4 points the stride is 5 rows, so element 2 reads rows 7 to 10.
                Riga = (Elemento - 1) * 5 + 1
                ReDim FXGauss(NumeroGauss, DimP), FYGauss(NumeroGauss, DimP)
            Case 4
                NumeroGauss = 4
                NumeroNodi = 8
                Riga = (Elemento - 1) * 5 + 1
                ReDim FXGauss(NumeroGauss, DimP), FYGauss(NumeroGauss, DimP)
        End Select

        DaltaBex.Solver.FrmAnalysisEventManager.RaiseProgressBar1ValChanged(Elemento)

        'LETTURA VALORI NEI PUNTI DI GAUSS
        For I1 = 1 To NumeroGauss
            For J1 = 1 To DimP
                If J1 <> DimP - 1 Then
                    ' Each cell must hold a value CDbl can convert. Column DimP-1 is not read and
                    ' stays 0 from the ReDim.
                    FXGauss(I1, J1) = CDbl(ModelData.ResultGrid2(I1 + Riga, J1 + IncrementoRowColonnaF))
                    FYGauss(I1, J1) = CDbl(ModelData.ResultGrid8(I1 + Riga, J1 + IncrementoRowColonnaF))
                End If
            Next J1
        Next I1

        Select Case SolverState.Mode
            '*********************
            '* UN PUNTO DI GAUSS: valore costante sui nodi
            '*********************
            Case 1
                ' With a single Gauss point, every node takes that point's value.
                For I1 = 1 To NumeroNodi
                    For J1 = 1 To DimP
                        If J1 <> DimP - 1 Then
                            FX(I1, J1) = FXGauss(1, J1)
                            FY(I1, J1) = FYGauss(1, J1)
                        End If
                    Next J1
                Next I1

                '*********************
                '* TRIANGOLO A 6 NODI - 3 PUNTI DI GAUSS
                '*********************
            Case 2
                Zeta(1) = 5 / 3
                Psi(1) = -1 / 3
                Zeta(2) = -1 / 3
                Psi(2) = 5 / 3
                Zeta(3) = -1 / 3
                Psi(3) = -1 / 3
                Zeta(4) = 2 / 3
                Psi(4) = -1 / 3
                Zeta(5) = 2 / 3
                Psi(5) = 2 / 3
                Zeta(6) = -1 / 3
                Psi(6) = 2 / 3

                ' The three weights sum to 1 at every node, so a uniform field comes back
                ' unchanged. Example: node 1 gets 5/3, -1/3 and -1/3. There is no DimP-1 test
                ' here; those entries take 0 because that Gauss column was never filled.
                For I1 = 1 To 6
                    N1 = Zeta(I1)
                    N2 = Psi(I1)
                    N3 = 1 - Zeta(I1) - Psi(I1)
                    For J1 = 1 To DimP
                        FX(I1, J1) = N1 * FXGauss(1, J1) + N2 * FXGauss(2, J1) + N3 * FXGauss(3, J1)
                        FY(I1, J1) = N1 * FYGauss(1, J1) + N2 * FYGauss(2, J1) + N3 * FYGauss(3, J1)
                    Next J1
                Next I1

                '*********************
                '* QUADRILATERO A 4 NODI - 4 PUNTI DI GAUSS
                '*********************
            Case 3
                ' The Gauss points sit at plus or minus 1/sqrt(3) in element coordinates, so the
                ' corners lie at plus or minus sqrt(3) in Gauss-point coordinates. The bilinear
                ' fit through the four points is evaluated there. Gauss points must come in the
                ' order (-,-), (+,-), (+,+), (-,+) to match N1 to N4.
                Zeta(1) = -1 * Math.Sqrt(3)
                Psi(1) = -1 * Math.Sqrt(3)
                Zeta(2) = 1 * Math.Sqrt(3)
                Psi(2) = -1 * Math.Sqrt(3)
                Zeta(3) = 1 * Math.Sqrt(3)
                Psi(3) = 1 * Math.Sqrt(3)
                Zeta(4) = -1 * Math.Sqrt(3)
                Psi(4) = 1 * Math.Sqrt(3)

                ' Example for node 1: N1 is about 1.866, N2 and N4 are -0.5, and N3 is about
                ' 0.134, summing to 1.
                For I1 = 1 To 4
                    N1 = 0.25 * (1 - Zeta(I1)) * (1 - Psi(I1))
                    N2 = 0.25 * (1 + Zeta(I1)) * (1 - Psi(I1))
                    N3 = 0.25 * (1 + Zeta(I1)) * (1 + Psi(I1))
                    N4 = 0.25 * (1 - Zeta(I1)) * (1 + Psi(I1))
                    For J1 = 1 To DimP
                        If J1 <> DimP - 1 Then
                            FX(I1, J1) = N1 * FXGauss(1, J1) + N2 * FXGauss(2, J1) + N3 * FXGauss(3, J1) + N4 * FXGauss(4, J1)
                            FY(I1, J1) = N1 * FYGauss(1, J1) + N2 * FYGauss(2, J1) + N3 * FYGauss(3, J1) + N4 * FYGauss(4, J1)
                        End If
                    Next J1
                Next I1

                '*********************
                '* QUADRILATERO A 8 NODI - 4 PUNTI DI GAUSS
                '*********************
            Case 4
                Zeta(1) = -1 * Math.Sqrt(3)
                Psi(1) = -1 * Math.Sqrt(3)
                Zeta(2) = 1 * Math.Sqrt(3)
                Psi(2) = -1 * Math.Sqrt(3)
                Zeta(3) = 1 * Math.Sqrt(3)
                Psi(3) = 1 * Math.Sqrt(3)
                Zeta(4) = -1 * Math.Sqrt(3)
                Psi(4) = 1 * Math.Sqrt(3)
                ' Midside nodes take 0 on one axis and use the same four-point bilinear fit.
                ' Example for node 5: weights are about 0.683, 0.683, -0.183 and -0.183.
                Zeta(5) = 0 * Math.Sqrt(3)
                Psi(5) = -1 * Math.Sqrt(3)
                Zeta(6) = 1 * Math.Sqrt(3)
                Psi(6) = 0 * Math.Sqrt(3)
                Zeta(7) = 0 * Math.Sqrt(3)
                Psi(7) = 1 * Math.Sqrt(3)
                Zeta(8) = -1 * Math.Sqrt(3)
                Psi(8) = 0 * Math.Sqrt(3)

                For I1 = 1 To 8
                    N1 = 0.25 * (1 - Zeta(I1)) * (1 - Psi(I1))
                    N2 = 0.25 * (1 + Zeta(I1)) * (1 - Psi(I1))
                    N3 = 0.25 * (1 + Zeta(I1)) * (1 + Psi(I1))
                    N4 = 0.25 * (1 - Zeta(I1)) * (1 + Psi(I1))
                    For J1 = 1 To DimP
                        If J1 <> DimP - 1 Then
                            FX(I1, J1) = N1 * FXGauss(1, J1) + N2 * FXGauss(2, J1) + N3 * FXGauss(3, J1) + N4 * FXGauss(4, J1)
                            FY(I1, J1) = N1 * FYGauss(1, J1) + N2 * FYGauss(2, J1) + N3 * FYGauss(3, J1) + N4 * FYGauss(4, J1)
                        End If
                    Next J1
                Next I1

        End Select

        Return

    End Sub

End Module
