' Turns the current nodal displacements into stresses at each integration point of every plane
' element, checks them against the element material's failure criterion, and adds the resulting
' body loads into the global vector KH. At points with F >= 0 it also grows the accumulated strain
' increments in Sigma0. When SigmaOld is 1 or SigmaNewI equals SigmaNewS it also stores the
' stresses in EpsilonV and SigmaV. After the element loop, segments, bolts and geosynthetics whose
' axial value exceeds their yield strength add an equal and opposite force pair into KH, once per
' crossing, using their Yielded flags as state kept between calls. FindMaxAbs returns the largest
' absolute entry of a 1-based vector.
Imports DaltaBex.Strutture
Imports System.Math

Partial Module ElementSolver

    ''' <summary>
    ''' KH is only added to here, never cleared, so it keeps whatever the caller put in it. Sigma0,
    ''' EpsilonV, SigmaV and the Yielded flags are also updated in place and carry state into the
    ''' next call.
    ''' </summary>
    Public Sub ComputeElementForces(ByRef LoadStep As Integer,
                             ByRef LoadValues() As Double,
                             ByRef LastLoadStep As Integer,
                             ByRef ShellOrtho(,) As Integer,
                             ByRef EpsilonV(,,) As Double,
                             ByRef SigmaV(,,) As Double,
                             ByRef SigmaOld As Integer,
                             ByRef SigmaNewI As Integer,
                             ByRef SigmaNewS As Integer,
                             ByRef KH() As Double,
                             ByRef Sigma0(,,) As Double,
                             ByRef LoadN As Double(,),
                             ByRef LoadE As Double(,),
                             ByRef LoadP As Double(,),
                             ByRef LoadM As Double(,))
        Dim F As Double, Theta As Double
        Dim NdofBar As Short
        Dim dQ1 As Double, dQ2 As Double, dQ3 As Double
        Dim SigM As Double, Dsbar As Double
        Dim Wgt() As Double
        Dim DetJ As Double
        Dim Comp As Short
        Dim Ndof As Short
        Dim Nip As Short
        Dim Nod As Short
        Dim SampP(,) As Double
        Dim Criterio As String
        Dim Alpa As Double
        Dim NBar As Short
        Dim Quot As Double
        Dim HF As Double
        Dim Bdylds() As Double
        Dim PlMat(4, 4) As Double
        Dim Vq(4) As Double
        Dim Erate(4) As Double
        Dim Pload(4) As Double
        Dim M1(4, 4) As Double
        Dim M2(4, 4) As Double
        Dim M3(4, 4) As Double
        Dim Ir As Short, Ic As Short
        Dim Disp() As Double
        Dim Der(,) As Double, Deriv(,) As Double
        Dim Eload() As Double
        Dim Dmat(4, 4) As Double
        Dim Strain(4) As Double
        Dim Stress(4) As Double
        Dim WP(1, 3) As Double
        Dim Stri() As Double, EpsMec() As Double
        Dim BarF(,) As Double, BarL(,) As Double, Coord(,) As Double
        Dim Fun() As Double
        Dim Jac(2, 2) As Double
        Dim JacI(2, 2) As Double
        Dim i As Integer, Iel As Integer
        Dim Ndi As Short = 4
        Dim Ndsp As Short = 2
        Dim Bee(,) As Double, BeeT(,) As Double
        Dim Btd(,) As Double, Km(,) As Double

        ' Ndof is always twice Nod, two displacement components per node. A Mode outside 1 to 4
        ' leaves both at zero, and every array below is then sized for no nodes.
        Select Case SolverState.Mode
            Case 1
                Nod = 3 : Ndof = 6
            Case 2
                Nod = 6 : Ndof = 12
            Case 3
                Nod = 4 : Ndof = 8
            Case 4
                Nod = 8 : Ndof = 16
        End Select
        ReDim Fun(Nod), Coord(Nod, 2), Disp(Ndof), Der(2, Nod), Deriv(2, Nod), Eload(Ndof), Bdylds(Ndof), BarF(Ndof, 1), BarL(4, 1)
        ReDim Bee(Ndi, Ndof), BeeT(Ndof, Ndi), Btd(Ndi, Ndof), Km(Ndof, Ndof)
        ' Modes 1 and 2 use 1 and 3 point triangle rules. Modes 3 and 4 both use a 4 point
        ' quadrilateral rule.
        Select Case SolverState.Mode
            Case 1
                Nip = 1
                ReDim SampP(Nip, 2), Wgt(Nip)
                Call FiniteElementMath.SetTriangleQuadrature(SampP, Wgt, Nip)
            Case 2
                Nip = 3
                ReDim SampP(Nip, 2), Wgt(Nip)
                Call FiniteElementMath.SetTriangleQuadrature(SampP, Wgt, Nip)
            Case 3
                Nip = 4
                ReDim SampP(Nip, 2), Wgt(Nip)
                Call FiniteElementMath2.FillIntegrationPointData(SampP, Wgt, Nip)
            Case 4
                Nip = 4
                ReDim SampP(Nip, 2), Wgt(Nip)
                Call FiniteElementMath2.FillIntegrationPointData(SampP, Wgt, Nip)
        End Select
        ReDim Stri(4), EpsMec(4)
        ' Elements 1 to LastLoadStep of ModelData.LocalElements are processed, and each is reached
        ' through its GlobalName.
        For Iel = 1 To LastLoadStep
            Call FiniteElementMath.ZeroVector(Bdylds, Ndof)
            ' HF scales every plastic strain increment of this element and depends only on its
            ' material's entries 1 and 2. For example, entry 1 = 30000 and entry 2 = 0.3 give 4 *
            ' 1.3 / 90000, about 5.78e-5.
            HF = 4 * (1 + SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType)) / (3 * SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType))
            Call FiniteElementMath.FillSolidElasticityMatrix(Dmat, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType))
            ' A zero in ShellOrtho marks a degree of freedom without an equation, so its
            ' displacement is taken as zero instead of being read from LoadValues.
            For i = 1 To Ndof
                If ShellOrtho(Iel, i) = 0 Then
                    Disp(i) = 0.0#
                Else
                    Disp(i) = LoadValues(ShellOrtho(Iel, i))
                End If
            Next
            For i = 1 To Nod
                Coord(i, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).Nodes(i)).XCoordinate
                Coord(i, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).Nodes(i)).YCoordinate
            Next
            For i = 1 To Nip
                Select Case SolverState.Mode
                    Case 1
                        Call FiniteElementMath.FillLinearShapeFunctions(Der, Fun, SampP, i)
                    Case 2
                        Call FiniteElementMath.FillQuadraticShapeFunctions(Der, Fun, SampP, i)
                    Case 3
                        Call FiniteElementMath2.ComputeElementJacobian(Der, Fun, SampP, i)
                    Case 4
                        Call FiniteElementMath.FillCubicShapeFunctions(Der, Fun, SampP, i)
                End Select
                ' The Jacobian is Der times Coord. Its inverse turns the local derivatives into
                ' Cartesian ones (Deriv), from which Bee and its transpose are built. DetJ is kept
                ' for the integration weight further down.
                Call FiniteElementMath.MultiplyMatrices(Der, Coord, Jac, Ndsp, Nod, Ndsp)
                Call FiniteElementMath.InvertTwoByTwo(Jac, JacI, DetJ)
                Call FiniteElementMath.MultiplyMatrices(JacI, Der, Deriv, Ndsp, Ndsp, Nod)
                Call FiniteElementMath.ZeroMatrixBlock(Bee, Ndi, Ndof)
                Call FiniteElementMath.TransposeMatrix(Bee, Deriv, Nod)
                Call FiniteElementMath.CopyTransposedMatrix(BeeT, Bee, Ndi, Ndof)
                ' Strain is Bee times Disp, less the increments already accumulated in Sigma0 at
                ' this point. Sigma0 is indexed by point and then by local element Iel, not by
                ' GlobalName.
                Call FemKernels.MultiplyMatrixVector(Bee, Disp, Ndi, Ndof, Strain)
                For Comp = 1 To Ndi
                    Strain(Comp) = Strain(Comp) - Sigma0(Comp, i, Iel)
                Next
                EpsMec(1) = Strain(1) + SigmaV(1, ModelData.LocalElements(Iel).GlobalName, i)
                EpsMec(2) = Strain(2) + SigmaV(2, ModelData.LocalElements(Iel).GlobalName, i)
                EpsMec(3) = Strain(3) + SigmaV(3, ModelData.LocalElements(Iel).GlobalName, i)
                EpsMec(4) = Strain(4) + SigmaV(4, ModelData.LocalElements(Iel).GlobalName, i)
                ' The trial stress adds the stored EpsilonV and takes LoadN away from components
                ' 1, 2 and 4 only, while component 3 gets no LoadN.
                Call FemKernels.MultiplyMatrixVector(Dmat, Strain, Ndi, Ndi, Stress)
                Stri(1) = Stress(1) + EpsilonV(1, ModelData.LocalElements(Iel).GlobalName, i) - LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                Stri(2) = Stress(2) + EpsilonV(2, ModelData.LocalElements(Iel).GlobalName, i) - LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                Stri(3) = Stress(3) + EpsilonV(3, ModelData.LocalElements(Iel).GlobalName, i)
                Stri(4) = Stress(4) + EpsilonV(4, ModelData.LocalElements(Iel).GlobalName, i) - LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                ' SigM, Dsbar and Theta from the trial stress feed both criteria below.
                Call ComputeStressInvariants(Stri, SigM, Dsbar, Theta)
                ' The criterion is chosen per material by comparing its text with two resource
                ' strings. A material matching neither gets no plastic strain increment and, with
                ' F below zero, no body load.
                F = -1.0#
                SolverState.Label = ModelData.StrengthMaterials(ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType).FailureCriteria
                Criterio = SolverState.Label
                If Criterio = ResourceStrings.GetString(20244) Then
                    ' The first criterion compares Dsbar with sqrt(3) times material entry 5. For
                    ' example, Dsbar = 20 and entry 5 = 10 give F = 20 - 17.32 = 2.68, so the
                    ' point yields.
                    F = Dsbar - Sqrt(3.0#) * SolverState.Matrix(5, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType)
                    ' This test comes before any check on F. When it holds, Pload is just the
                    ' stress with LoadN added back, and no plastic increment is taken whatever F
                    ' is.
                    If SigmaOld = 1 Or SigmaNewI = SigmaNewS Then
                        Stri(1) = Stress(1) + EpsilonV(1, ModelData.LocalElements(Iel).GlobalName, i) + LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(2) = Stress(2) + EpsilonV(2, ModelData.LocalElements(Iel).GlobalName, i) + LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(3) = Stress(3) + EpsilonV(3, ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(4) = Stress(4) + EpsilonV(4, ModelData.LocalElements(Iel).GlobalName, i) + LoadN(ModelData.LocalElements(Iel).GlobalName, i)
                        Call FiniteElementMath.CopyVectorRange(Stri, Pload, Ndi)
                    ElseIf F >= 0 Then
                        dQ1 = 0.0#
                        ' Only the Dsbar derivative is nonzero for this criterion, so PlMat
                        ' reduces to F times M2 times 1.5 / Dsbar.
                        dQ2 = 1.5 / Dsbar
                        dQ3 = 0.0#
                        Call BuildInvariantMatrices(Stri, M1, M2, M3)
                        For Ir = 1 To Ndi
                            For Ic = 1 To Ndi
                                PlMat(Ir, Ic) = F * (M1(Ir, Ic) * dQ1 + M2(Ir, Ic) * dQ2 + M3(Ir, Ic) * dQ3)
                            Next
                        Next
                        ' The flow vector Vq = PlMat times Stri, scaled by HF, gives the strain
                        ' increment Erate. It is added into Sigma0, so the next call sees a
                        ' smaller elastic strain, and Dmat times Erate becomes the load Pload.
                        Call FemKernels.MultiplyMatrixVector(PlMat, Stri, Ndi, Ndi, Vq)
                        For Comp = 1 To Ndi
                            Erate(Comp) = Vq(Comp) * HF
                            Sigma0(Comp, i, Iel) = Sigma0(Comp, i, Iel) + Erate(Comp)
                        Next
                        Call FemKernels.MultiplyMatrixVector(Dmat, Erate, Ndi, Ndi, Pload)
                    End If
                ElseIf Criterio = ResourceStrings.GetString(20255) Then
                    ' The second criterion gets F from material entries 7 and 6 and the three
                    ' invariants. Its flag branch stores the stress without LoadN, unlike the
                    ' first criterion.
                    Call ComputeYieldFunction(SolverState.Matrix(7, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType), SolverState.Matrix(6, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType), SigM, Dsbar, Theta, F)
                    If SigmaOld = 1 Or SigmaNewI = SigmaNewS Then
                        Stri(1) = Stress(1) + EpsilonV(1, ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(2) = Stress(2) + EpsilonV(2, ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(3) = Stress(3) + EpsilonV(3, ModelData.LocalElements(Iel).GlobalName, i)
                        Stri(4) = Stress(4) + EpsilonV(4, ModelData.LocalElements(Iel).GlobalName, i)
                        Call FiniteElementMath.CopyVectorRange(Stri, Pload, Ndi)
                    ElseIf F >= 0 Then
                        ' Here the three derivatives come from material entry 8 and the Lode angle
                        ' Theta, so all three matrices M1 to M3 can contribute.
                        Call ComputeLodeDerivatives(SolverState.Matrix(8, ModelData.Elements(ModelData.LocalElements(Iel).GlobalName).MaterialType), Dsbar, Theta, dQ1, dQ2, dQ3)
                        Call BuildInvariantMatrices(Stri, M1, M2, M3)
                        For Ir = 1 To Ndi
                            For Ic = 1 To Ndi
                                PlMat(Ir, Ic) = F * (M1(Ir, Ic) * dQ1 + M2(Ir, Ic) * dQ2 + M3(Ir, Ic) * dQ3)
                            Next
                        Next
                        Call FemKernels.MultiplyMatrixVector(PlMat, Stri, Ndi, Ndi, Vq)
                        For Comp = 1 To Ndi
                            Erate(Comp) = Vq(Comp) * HF
                            Sigma0(Comp, i, Iel) = Sigma0(Comp, i, Iel) + Erate(Comp)
                        Next
                        Call FemKernels.MultiplyMatrixVector(Dmat, Erate, Ndi, Ndi, Pload)
                    End If
                End If
                ' Pload is used only when F >= 0. In that case one of the branches above has just
                ' filled it for this point.
                If F >= 0 Then
                    Call FemKernels.MultiplyMatrixVector(BeeT, Pload, Ndof, Ndi, Eload)
                    If SolverState.Mode = 3 Or SolverState.Mode = 4 Then
                        ' Quadrilateral weights are used as they are, while triangle weights get a
                        ' 0.5 factor for the triangle's area. For example, a triangle with DetJ =
                        ' 2 and weight 1 gives Quot = 1.
                        Quot = DetJ * Wgt(i)
                    Else
                        Quot = 0.5 * DetJ * Wgt(i)
                    End If
                    For Comp = 1 To Ndof
                        Bdylds(Comp) = Bdylds(Comp) + Eload(Comp) * Quot
                    Next
                End If
                ' The same stress goes into both EpsilonV and SigmaV. The next call's trial stress
                ' starts from EpsilonV and from SigmaV.
                If SigmaOld = 1 Or SigmaNewI = SigmaNewS Then
                    EpsilonV(1, ModelData.LocalElements(Iel).GlobalName, i) = Stri(1)
                    EpsilonV(2, ModelData.LocalElements(Iel).GlobalName, i) = Stri(2)
                    EpsilonV(3, ModelData.LocalElements(Iel).GlobalName, i) = Stri(3)
                    EpsilonV(4, ModelData.LocalElements(Iel).GlobalName, i) = Stri(4)
                    SigmaV(1, ModelData.LocalElements(Iel).GlobalName, i) = Stri(1)
                    SigmaV(2, ModelData.LocalElements(Iel).GlobalName, i) = Stri(2)
                    SigmaV(3, ModelData.LocalElements(Iel).GlobalName, i) = Stri(3)
                    SigmaV(4, ModelData.LocalElements(Iel).GlobalName, i) = Stri(4)
                End If
            Next
            ' The element body loads are scattered into KH through the same ShellOrtho map used to
            ' gather Disp, skipping zero entries.
            For i = 1 To Ndof
                If ShellOrtho(Iel, i) <> 0 Then
                    KH(ShellOrtho(Iel, i)) = KH(ShellOrtho(Iel, i)) + Bdylds(i)
                End If
            Next
            ' Every segment active at LoadStep is checked, but only those with behaviour string
            ' 20236 lying in this element's GlobalName act, so each segment is handled in the pass
            ' of its own element.
            For i = 1 To UBound(ElementShapeFunctions.Segments, 1)
                If ElementShapeFunctions.Segments(i).Stage <= LoadStep Then
                    If ElementShapeFunctions.Segments(i).Behaviour = ResourceStrings.GetString(20236) And ElementShapeFunctions.Segments(i).PlaneElem = ModelData.LocalElements(Iel).GlobalName Then
                        ' A force is added only on the pass where the value first exceeds the
                        ' yield strength. While it stays above, Yielded stays True and nothing
                        ' more is added. Dropping back to or below the yield strength clears
                        ' Yielded, so a later crossing adds the force again.
                        If Abs(LoadE(i, 1)) > ModelData.BeamMaterials(ElementShapeFunctions.Segments(i).MaterialType).YieldStrength Then
                            If Not ElementShapeFunctions.Segments(i).Yielded Then
                                ' The yield term is multiplied by zero, so each magnitude equals
                                ' Abs(LoadE(i, 1)). For example, LoadE = -150 and Beta = 0 give
                                ' BarL = (150, 0, -150, 0).
                                BarL(1, 1) = Abs(Abs(LoadE(i, 1)) - 0.0# * ModelData.BeamMaterials(ElementShapeFunctions.Segments(i).MaterialType).YieldStrength) * Cos(ElementShapeFunctions.Segments(i).Beta)
                                BarL(2, 1) = Abs(Abs(LoadE(i, 1)) - 0.0# * ModelData.BeamMaterials(ElementShapeFunctions.Segments(i).MaterialType).YieldStrength) * Sin(ElementShapeFunctions.Segments(i).Beta)
                                BarL(3, 1) = -Abs(Abs(LoadE(i, 1)) - 0.0# * ModelData.BeamMaterials(ElementShapeFunctions.Segments(i).MaterialType).YieldStrength) * Cos(ElementShapeFunctions.Segments(i).Beta)
                                BarL(4, 1) = -Abs(Abs(LoadE(i, 1)) - 0.0# * ModelData.BeamMaterials(ElementShapeFunctions.Segments(i).MaterialType).YieldStrength) * Sin(ElementShapeFunctions.Segments(i).Beta)
                                ' ComputeShapeMatrices maps the four end forces onto this
                                ' element's Ndof entries of BarF, which are then scattered with
                                ' ShellOrtho like the body loads.
                                Call ComputeShapeMatrices(i, BarL, BarF)
                                For Comp = 1 To Ndof
                                    If ShellOrtho(Iel, Comp) <> 0 Then
                                        KH(ShellOrtho(Iel, Comp)) = KH(ShellOrtho(Iel, Comp)) + BarF(Comp, 1)
                                    End If
                                Next
                            End If
                            ElementShapeFunctions.Segments(i).Yielded = True
                        Else
                            ElementShapeFunctions.Segments(i).Yielded = False
                        End If
                    End If
                End If
            Next
        Next
        ' NBar counts only bolts that pass both tests, and it indexes the rows of LoadP. The bolt
        ' index i, not NBar, indexes SolverState.Grid.
        NBar = 0
        For i = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(i).Stage <= LoadStep Then
                If ModelData.BoltElements(i).Behaviour = ResourceStrings.GetString(20236) And ModelData.BoltElements(i).ModelType = ResourceStrings.GetString(20276) Then
                    NBar = NBar + 1
                    If Abs(LoadP(NBar, 1)) > ModelData.BeamMaterials(ModelData.BoltElements(i).MaterialType).YieldStrength Then
                        If Not ModelData.BoltElements(i).Yielded Then
                            ' Atan2 of the end coordinates gives the bolt angle from end 1 to end
                            ' 2. If both ends coincide, Sign gives 0 and Alpa is 0, so the force
                            ' pair lies along x.
                            If ModelData.BoltElements(i).XValues(2) - ModelData.BoltElements(i).XValues(1) <> 0.0# Then
                                Alpa = Atan2(ModelData.BoltElements(i).YValues(2) - ModelData.BoltElements(i).YValues(1), ModelData.BoltElements(i).XValues(2) - ModelData.BoltElements(i).XValues(1))
                            Else
                                ' This branch covers a vertical bolt, with a value close to pi/2
                                ' upward and -pi/2 downward. Alpa points from end 1 to end 2, so
                                ' swapping the two ends gives the same pair of forces.
                                Alpa = Sign(ModelData.BoltElements(i).YValues(2) - ModelData.BoltElements(i).YValues(1)) * 1.57079635
                            End If
                            ' As for segments, the whole axial value is applied, in the pull
                            ' direction Alpa at end 1 and reversed at end 2.
                            BarL(1, 1) = Abs(Abs(LoadP(NBar, 1))) * Cos(Alpa)
                            BarL(2, 1) = Abs(Abs(LoadP(NBar, 1))) * Sin(Alpa)
                            BarL(3, 1) = -Abs(Abs(LoadP(NBar, 1))) * Cos(Alpa)
                            BarL(4, 1) = -Abs(Abs(LoadP(NBar, 1))) * Sin(Alpa)
                            ' A bolt spans two elements, so its force vector has twice the
                            ' element's Ndof entries.
                            Select Case SolverState.Mode
                                Case 1
                                    NdofBar = 12
                                Case 2
                                    NdofBar = 24
                                Case 3
                                    NdofBar = 16
                                Case 4
                                    NdofBar = 32
                            End Select
                            ' BarF is resized here because it was sized to Ndof for segments. The
                            ' element loop has already finished, so the resize does not affect it.
                            ReDim BarF(NdofBar, 1)
                            Call BuildElementMatrices(i, BarL, BarF)
                            For Comp = 1 To NdofBar
                                ' Grid row i maps each bolt entry to an equation number, and zero
                                ' entries are skipped as with ShellOrtho.
                                If SolverState.Grid(i, Comp) <> 0 Then
                                    KH(SolverState.Grid(i, Comp)) = KH(SolverState.Grid(i, Comp)) + BarF(Comp, 1)
                                End If
                            Next
                        End If
                        ModelData.BoltElements(i).Yielded = True
                    Else
                        ModelData.BoltElements(i).Yielded = False
                    End If
                End If
            End If
        Next
        ' NGeo counts every geosynthetic active at LoadStep, as the rows of Lookup do.
        Dim NGeo As Short = 0
        For i = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(i).Stage <= LoadStep Then
                NGeo = NGeo + 1
                If ModelData.GeosyntheticElements(i).Behaviour = ResourceStrings.GetString(20236) Then
                    ' LoadM is read by the geosynthetic's own index i, while Lookup is read by the
                    ' running count NGeo.
                    If Abs(LoadM(i, 1)) > ModelData.BeamMaterials(ModelData.GeosyntheticElements(i).MaterialType).YieldStrength Then
                        If Not ModelData.GeosyntheticElements(i).Yielded Then
                            If ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(1)).XCoordinate <> 0.0# Then
                                Alpa = Atan2(ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(1)).YCoordinate, ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(1)).XCoordinate)
                            Else
                                Alpa = Sign(ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(i).Nodes(1)).YCoordinate) * 1.57079635
                            End If
                            ' Geosynthetic forces go into KH directly through the four Lookup
                            ' entries, with no shape function step. The direction is taken from
                            ' the element's two nodes.
                            BarL(1, 1) = Abs(LoadM(i, 1)) * Cos(Alpa)
                            BarL(2, 1) = Abs(LoadM(i, 1)) * Sin(Alpa)
                            BarL(3, 1) = -Abs(LoadM(i, 1)) * Cos(Alpa)
                            BarL(4, 1) = -Abs(LoadM(i, 1)) * Sin(Alpa)
                            For Comp = 1 To 4
                                If SolverState.Lookup(NGeo, Comp) <> 0 Then
                                    KH(SolverState.Lookup(NGeo, Comp)) = KH(SolverState.Lookup(NGeo, Comp)) + BarL(Comp, 1)
                                End If
                            Next
                        End If
                        ModelData.GeosyntheticElements(i).Yielded = True
                    Else
                        ModelData.GeosyntheticElements(i).Yielded = False
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ris ends as the largest absolute value among Vet(1) to Vet(i1). Vet must have an entry at
    ''' index 1.
    ''' </summary>
    Sub FindMaxAbs(ByRef Vet() As Double, ByRef i1 As Integer, ByRef Ris As Double)
        Dim k As Integer

        ' Starting from entry 1 means an i1 below 2 returns Abs(Vet(1)). For example, Vet = (3,
        ' -7, 5) with i1 = 3 gives Ris = 7.
        Ris = Math.Abs(Vet(1))
        For k = 2 To i1
            If Ris < Math.Abs(Vet(k)) Then
                Ris = Math.Abs(Vet(k))
            End If
        Next k
    End Sub
End Module
