' Turns the current global displacements into per-element strains and stresses, and adds the
' resulting internal force corrections into ForceVector. Each element is integrated over its Gauss
' points. Displacements gathered through DofMap give strains, and plastic strain and pore pressure
' are removed from them. The stress is checked against the material's failure criterion, and
' either the full stress or a plastic stress correction is integrated back into element nodal
' forces. After the elements, non-linear segments, bolts and geosynthetics are checked against
' their yield strengths, with their Yielded flags carrying state from one call to the next.
Partial Module ElementSolver

    ''' <summary>
    ''' All arguments are ByRef and every array is used 1-based. ForceVector is only added to, never
    ''' cleared, so the caller decides what it starts from. PlasticStrain(component, Gauss point,
    ''' element) accumulates across calls. Stresses and Strains are written only when Iteration is 1
    ''' or StepIndex equals StepCount. Loops use the local index Elem for DofMap and PlasticStrain,
    ''' but the element's GlobalName for PorePressure, Stresses and Strains.
    ''' </summary>
    Public Sub UpdateElementStresses(ByRef CurrentStage As Integer, ByRef Displacements() As Double, ByRef ElementCount As Integer, ByRef DofMap(,) As Integer, ByRef Iteration As Integer, ByRef StepIndex As Integer, ByRef StepCount As Integer, ByRef ForceVector() As Double, ByRef PlasticStrain(,,) As Double, ByRef ReductionFactor As Double, ByRef Stresses(,,) As Double, ByRef Strains(,,) As Double, ByRef PorePressure(,) As Double, ByRef SegmentForces(,) As Double, ByRef BoltForces(,) As Double, ByRef GeosyntheticForces(,) As Double)

        Dim YieldValue As Double
        Dim LodeAngle As Double
        Dim DofCount As Int16
        Dim Coef1 As Double
        Dim Coef2 As Double
        Dim Coef3 As Double
        Dim MeanStress As Double
        Dim EquivStress As Double
        Dim Weights() As Double
        Dim DetJ As Double
        Dim Comp As Int16
        Dim ElemDof As Int16
        Dim GaussCount As Int16
        Dim NodeCount As Int16
        Dim GaussPoints(,) As Double
        Dim CountLodElem As Int16
        Dim Angle As Double
        Dim Factor As Double
        Dim PlasticScale As Double
        Dim ElemForces() As Double
        Dim NodalLoads(,) As Double
        Dim EndForces(,) As Double
        Dim PlasticMatrix(4, 4) As Double
        Dim FlowVector(4) As Double
        Dim StrainInc(4) As Double
        Dim StressCorr(4) As Double
        Dim M1(4, 4) As Double
        Dim M2(4, 4) As Double
        Dim M3(4, 4) As Double
        Dim Row As Int16
        Dim Col As Int16
        Dim ElemDisp() As Double
        Dim LocalDeriv(,) As Double
        Dim CartDeriv(,) As Double
        Dim NodalVec() As Double
        Dim Elastic(4, 4) As Double
        Dim StrainVec(4) As Double
        Dim StressVec(4) As Double
        Dim Coords(,) As Double
        Dim Shape() As Double
        Dim Jacobian(2, 2) As Double
        Dim InvJacobian(2, 2) As Double
        Dim Idx As Integer
        Dim Elem As Integer
        ' Four stress and strain components per Gauss point and two coordinate directions; the
        ' fixed (4, 4) and (4) work arrays above are sized to match NComp.
        Dim NComp As Int16 = 4
        Dim NDim As Int16 = 2
        Dim PiValue As Double
        Dim TanPhi As Double
        Dim TanPsi As Double
        Dim Phi As Double
        Dim Psi As Double
        Dim SinPhi As Double
        Dim Cohesion As Double
        Dim BMatrix(,) As Double
        Dim BTrans(,) As Double

        ' Mode picks 3-, 6-, 4- or 8-node elements with two degrees of freedom per node, so
        ' ElemDof is always 2 * NodeCount. Any other Mode leaves both counts at zero, and the
        ' element integration below then adds nothing.
        Select Case SolverState.Mode
            Case 1
                NodeCount = 3
                ElemDof = 6
            Case 2
                NodeCount = 6
                ElemDof = 12
            Case 3
                NodeCount = 4
                ElemDof = 8
            Case 4
                NodeCount = 8
                ElemDof = 16
        End Select

        ' Sizes are set once per call and reused for every element; index 0 of each dimension
        ' stays unused.
        ReDim Shape(NodeCount), Coords(NodeCount, 2), ElemDisp(ElemDof), LocalDeriv(2, NodeCount), CartDeriv(2, NodeCount)
        ReDim NodalVec(ElemDof), ElemForces(ElemDof), NodalLoads(ElemDof, 1), EndForces(4, 1)
        ReDim BMatrix(NComp, ElemDof), BTrans(ElemDof, NComp)

        ' Modes 1 and 2 get 1 and 3 points from SetTriangleQuadrature, and modes 3 and 4 get 4
        ' points each from FillIntegrationPointData. GaussCount also bounds the Gauss-point index
        ' of PlasticStrain, PorePressure, Stresses and Strains.
        Select Case SolverState.Mode
            Case 1
                GaussCount = 1
                ReDim GaussPoints(GaussCount, 2)
                ReDim Weights(GaussCount)
                Call FiniteElementMath.SetTriangleQuadrature(GaussPoints, Weights, GaussCount)
            Case 2
                GaussCount = 3
                ReDim GaussPoints(GaussCount, 2)
                ReDim Weights(GaussCount)
                Call FiniteElementMath.SetTriangleQuadrature(GaussPoints, Weights, GaussCount)
            Case 3
                GaussCount = 4
                ReDim GaussPoints(GaussCount, 2)
                ReDim Weights(GaussCount)
                Call FiniteElementMath2.FillIntegrationPointData(GaussPoints, Weights, GaussCount)
            Case 4
                GaussCount = 4
                ReDim GaussPoints(GaussCount, 2)
                ReDim Weights(GaussCount)
                Call FiniteElementMath2.FillIntegrationPointData(GaussPoints, Weights, GaussCount)
        End Select

        For Elem = 1 To ElementCount

            ' Each element's forces start from zero. Their sum over the Gauss points is scattered
            ' into ForceVector after the point loop.
            Call FiniteElementMath.ZeroVector(ElemForces, ElemDof)

            ' The same approximate pi is used for every degree-radian conversion here. An
            ' unreduced angle therefore comes back from the Tan/Atan round trip equal to its
            ' stored value within rounding.
            PiValue = 3.1415926

            ' Material rows 7 and 8 hold angles in degrees, and any strength reduction works on
            ' their tangents, not on the angles themselves.
            TanPhi = Math.Tan(SolverState.Matrix(7, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType) * PiValue / 180)
            TanPsi = Math.Tan(SolverState.Matrix(8, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType) * PiValue / 180)

            ' PHI_C_REDUCTION 1 or 3 divides tan of the friction angle by ReductionFactor. E.g. 30°: tan
            ' 0.5774 / 1.5 = 0.3849, giving about 21.05°. ReductionFactor must be nonzero.
            If ConfigState.PHI_C_REDUCTION = 1 Or ConfigState.PHI_C_REDUCTION = 3 Then
                Phi = Math.Atan(TanPhi / ReductionFactor) * 180 / PiValue
                Psi = Math.Atan(TanPsi / ReductionFactor) * 180 / PiValue
            Else
                Phi = Math.Atan(TanPhi) * 180 / PiValue
                Psi = Math.Atan(TanPsi) * 180 / PiValue
            End If

            ' SinPhi comes from the possibly reduced angle, so PlasticScale below also changes
            ' with ReductionFactor.
            SinPhi = Math.Sin(Phi * PiValue / 180)

            ' PlasticScale turns each flow vector into a strain increment, using material rows 1
            ' and 2 and SinPhi. For example, row 1 = 100000, row 2 = 0.3 and a 30 degree angle
            ' give 4*1.3*0.4 / (100000*(0.4+0.25)) = 2.08/65000 = 3.2e-5.
            PlasticScale = 4 * (1 + SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType)) * (1 - 2 * SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType)) / (SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType) * (1 - 2 * SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType) + SinPhi ^ 2))

            ' PHI_C_REDUCTION 1 or 2 reduces cohesion, so PHI_C_REDUCTION 1 reduces both strengths, 2 only
            ' cohesion and 3 only friction.
            If ConfigState.PHI_C_REDUCTION = 1 Or ConfigState.PHI_C_REDUCTION = 2 Then
                Cohesion = SolverState.Matrix(6, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType) / ReductionFactor
            Else
                Cohesion = SolverState.Matrix(6, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType)
            End If

            ' Elastic, built from material rows 1 and 2, is used twice per Gauss point: once to
            ' get the stress from the elastic strain, and once to turn a plastic strain increment
            ' into a stress correction.
            Call FiniteElementMath.FillSolidElasticityMatrix(Elastic, SolverState.Matrix(1, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType), SolverState.Matrix(2, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType))

            For Idx = 1 To ElemDof
                ' A DofMap entry of 0 marks a degree of freedom with no equation. Its displacement
                ' is taken as zero here, and its force is dropped when scattering.
                If DofMap(Elem, Idx) = 0 Then
                    ElemDisp(Idx) = 0
                Else
                    ElemDisp(Idx) = Displacements(DofMap(Elem, Idx)) 'displacement vector
                End If
            Next Idx

            For Idx = 1 To NodeCount
                Coords(Idx, 1) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).Nodes(Idx)).XCoordinate
                Coords(Idx, 2) = ModelData.Nodes(ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).Nodes(Idx)).YCoordinate
            Next Idx

            For Idx = 1 To GaussCount

                ' Each branch fills LocalDeriv (2 x NodeCount) and Shape at Gauss point Idx for
                ' the element family chosen by Mode.
                Select Case SolverState.Mode
                    Case 1
                        Call FiniteElementMath.FillLinearShapeFunctions(LocalDeriv, Shape, GaussPoints, Idx)
                    Case 2
                        Call FiniteElementMath.FillQuadraticShapeFunctions(LocalDeriv, Shape, GaussPoints, Idx)
                    Case 3
                        Call FiniteElementMath2.ComputeElementJacobian(LocalDeriv, Shape, GaussPoints, Idx)
                    Case 4
                        Call FiniteElementMath.FillCubicShapeFunctions(LocalDeriv, Shape, GaussPoints, Idx)
                End Select

                ' Jacobian = LocalDeriv (2 x NodeCount) times Coords (NodeCount x 2). Its inverse
                ' maps the local derivatives to x, y derivatives in CartDeriv, and DetJ scales the
                ' integration weight further down.
                Call FiniteElementMath.MultiplyMatrices(LocalDeriv, Coords, Jacobian, NDim, NodeCount, NDim)
                Call FiniteElementMath.InvertTwoByTwo(Jacobian, InvJacobian, DetJ)
                Call FiniteElementMath.MultiplyMatrices(InvJacobian, LocalDeriv, CartDeriv, NDim, NDim, NodeCount)
                ' BMatrix is zeroed before it is filled from CartDeriv at each point. BTrans keeps
                ' its transpose, which maps stresses back to nodal forces.
                Call FiniteElementMath.ZeroMatrixBlock(BMatrix, NComp, ElemDof)
                Call FiniteElementMath.TransposeMatrix(BMatrix, CartDeriv, NodeCount)
                Call FiniteElementMath.CopyTransposedMatrix(BTrans, BMatrix, NComp, ElemDof)
                ' StrainVec = BMatrix x ElemDisp is the total strain at this point.
                Call FemKernels.MultiplyMatrixVector(BMatrix, ElemDisp, NComp, ElemDof, StrainVec)

                For Comp = 1 To NComp
                    ' Removing the plastic strain accumulated so far leaves the elastic part. That
                    ' part drives the stress and is also what Strains stores.
                    StrainVec(Comp) = StrainVec(Comp) - PlasticStrain(Comp, Idx, Elem)
                Next Comp

                Call FemKernels.MultiplyMatrixVector(Elastic, StrainVec, NComp, NComp, StressVec)

                ' Pore pressure is taken off components 1, 2 and 4 only, leaving component 3
                ' unchanged. The invariants and the yield check therefore work on the stress net
                ' of pore pressure.
                StressVec(1) = StressVec(1) - PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                StressVec(2) = StressVec(2) - PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                StressVec(4) = StressVec(4) - PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)

                ' MeanStress, EquivStress and LodeAngle from this stress feed both yield criteria
                ' below. A YieldValue of zero or more means the point is at or past yield.
                Call ComputeStressInvariants(StressVec, MeanStress, EquivStress, LodeAngle)

                ' Label is overwritten at every Gauss point from the element's material. A material
                ' matching neither criterion keeps YieldValue below zero and gets no plastic force.
                YieldValue = -1
                SolverState.Label = ModelData.StrengthMaterials(ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType).FailureCriteria

                Select Case SolverState.Label
                    Case ResourceStrings.GetString(18807)
                        ' For example, EquivStress 200 with row 5 equal to 100 gives 200 - 173.2 =
                        ' 26.8, so the point yields. Row 5 is not reduced by ReductionFactor.
                        YieldValue = EquivStress - Math.Sqrt(3) * SolverState.Matrix(5, ModelData.Elements(ModelData.LocalElements(Elem).GlobalName).MaterialType)

                        ' On the first iteration or the last step, no plastic strain is added.
                        ' Pore pressure is put back and the whole stress becomes StressCorr, so
                        ' the point contributes its full internal force, and this restored stress
                        ' is what Stresses records.
                        If Iteration = 1 Or StepIndex = StepCount Then
                            StressVec(1) = StressVec(1) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            StressVec(2) = StressVec(2) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            StressVec(4) = StressVec(4) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            Call FiniteElementMath.CopyVectorRange(StressVec, StressCorr, NComp)
                        ElseIf YieldValue >= 0 Or (Iteration = 1 Or StepIndex = StepCount) Then
                            Coef1 = 0
                            ' Only the M2 term is used for this criterion. EquivStress cannot be
                            ' zero here when row 5 is positive, since YieldValue >= 0 then needs
                            ' EquivStress >= sqrt(3) * row 5.
                            Coef2 = 1.5 / EquivStress
                            Coef3 = 0

                            Call BuildInvariantMatrices(StressVec, M1, M2, M3)

                            For Row = 1 To NComp
                                For Col = 1 To NComp
                                    ' The invariant matrices are scaled by YieldValue, so the flow
                                    ' vector grows with how far the stress lies past the yield
                                    ' surface.
                                    PlasticMatrix(Row, Col) = YieldValue * (M1(Row, Col) * Coef1 + M2(Row, Col) * Coef2 + M3(Row, Col) * Coef3)
                                Next Col
                            Next Row

                            Call FemKernels.MultiplyMatrixVector(PlasticMatrix, StressVec, NComp, NComp, FlowVector)

                            For Comp = 1 To NComp
                                ' Each increment is kept in PlasticStrain for later calls. It is
                                ' also converted through Elastic into StressCorr, which is the
                                ' force this point sends back.
                                StrainInc(Comp) = FlowVector(Comp) * PlasticScale
                                PlasticStrain(Comp, Idx, Elem) = PlasticStrain(Comp, Idx, Elem) + StrainInc(Comp)
                            Next Comp

                            Call FemKernels.MultiplyMatrixVector(Elastic, StrainInc, NComp, NComp, StressCorr)
                        End If

                    Case ResourceStrings.GetString(18786)
                        Call ComputeYieldFunction(Phi, Cohesion, MeanStress, EquivStress, LodeAngle, YieldValue)

                        ' The same first-iteration and last-step rule as the criterion above, with
                        ' StressCorr holding the full stress.
                        If Iteration = 1 Or StepIndex = StepCount Then
                            StressVec(1) = StressVec(1) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            StressVec(2) = StressVec(2) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            StressVec(4) = StressVec(4) + PorePressure(ModelData.LocalElements(Elem).GlobalName, Idx)
                            Call FiniteElementMath.CopyVectorRange(StressVec, StressCorr, NComp)
                        ElseIf YieldValue >= 0 Then
                            ' The flow coefficients here come from Psi, while the yield test above
                            ' used Phi and Cohesion.
                            Call ComputeLodeDerivatives(Psi, EquivStress, LodeAngle, Coef1, Coef2, Coef3)
                            Call BuildInvariantMatrices(StressVec, M1, M2, M3)

                            For Row = 1 To NComp
                                For Col = 1 To NComp
                                    PlasticMatrix(Row, Col) = YieldValue * (M1(Row, Col) * Coef1 + M2(Row, Col) * Coef2 + M3(Row, Col) * Coef3)
                                Next Col
                            Next Row

                            Call FemKernels.MultiplyMatrixVector(PlasticMatrix, StressVec, NComp, NComp, FlowVector)

                            For Comp = 1 To NComp
                                StrainInc(Comp) = FlowVector(Comp) * PlasticScale
                                PlasticStrain(Comp, Idx, Elem) = PlasticStrain(Comp, Idx, Elem) + StrainInc(Comp)
                            Next Comp

                            Call FemKernels.MultiplyMatrixVector(Elastic, StrainInc, NComp, NComp, StressCorr)
                        End If
                End Select

                ' Forces are integrated only where plastic flow was computed or the full stress
                ' was taken; other points add nothing.
                If YieldValue >= 0 Or (Iteration = 1 Or StepIndex = StepCount) Then
                    Call FemKernels.MultiplyMatrixVector(BTrans, StressCorr, ElemDof, NComp, NodalVec)

                    ' Modes 3 and 4 use DetJ times the weight, while modes 1 and 2 take an extra
                    ' 0.5. For example, DetJ 2 and weight 1 give 2 in mode 3 but 1 in mode 1.
                    If SolverState.Mode = 3 Or SolverState.Mode = 4 Then
                        Factor = DetJ * Weights(Idx)
                    Else
                        Factor = 0.5 * DetJ * Weights(Idx)
                    End If

                    For Comp = 1 To ElemDof
                        ElemForces(Comp) = ElemForces(Comp) + NodalVec(Comp) * Factor
                    Next Comp
                End If

                ' Results are indexed by global element name and Gauss point. On other iterations
                ' the earlier values stay in place.
                If Iteration = 1 Or StepIndex = StepCount Then
                    Stresses(1, ModelData.LocalElements(Elem).GlobalName, Idx) = StressVec(1)
                    Stresses(2, ModelData.LocalElements(Elem).GlobalName, Idx) = StressVec(2)
                    Stresses(3, ModelData.LocalElements(Elem).GlobalName, Idx) = StressVec(3)
                    Stresses(4, ModelData.LocalElements(Elem).GlobalName, Idx) = StressVec(4)
                    Strains(1, ModelData.LocalElements(Elem).GlobalName, Idx) = StrainVec(1)
                    Strains(2, ModelData.LocalElements(Elem).GlobalName, Idx) = StrainVec(2)
                    Strains(3, ModelData.LocalElements(Elem).GlobalName, Idx) = StrainVec(3)
                    Strains(4, ModelData.LocalElements(Elem).GlobalName, Idx) = StrainVec(4)
                End If

            Next Idx

            ' Element forces are scattered through the same DofMap row that was used to gather
            ' displacements.
            For Idx = 1 To ElemDof
                If DofMap(Elem, Idx) <> 0 Then
                    ForceVector(DofMap(Elem, Idx)) = ForceVector(DofMap(Elem, Idx)) + ElemForces(Idx)
                End If
            Next Idx

            ' Segments are checked inside the element loop, so a segment acts only for an element
            ' whose GlobalName equals its PlaneElem. Segments from later stages are skipped.
            For Idx = 1 To UBound(ElementShapeFunctions.Segments, 1)
                If ElementShapeFunctions.Segments(Idx).Stage <= CurrentStage Then

                    If ElementShapeFunctions.Segments(Idx).Behaviour = "Non Linear" And ElementShapeFunctions.Segments(Idx).PlaneElem = ModelData.LocalElements(Elem).GlobalName Then
                        ' Yielded makes the end forces one-off. They are added only on the call
                        ' where the force first exceeds the yield strength and are not repeated
                        ' while it stays above. Once the force drops back, Yielded resets to
                        ' False, so a later exceedance loads again.
                        If Math.Abs(SegmentForces(Idx, 1)) > ModelData.BeamMaterials(ElementShapeFunctions.Segments(Idx).MaterialType).YieldStrength Then

                            If ElementShapeFunctions.Segments(Idx).Yielded = False Then

                                ' The yield-strength term is multiplied by zero, so the full force
                                ' magnitude acts along Beta. End 1 gets +|F|(cos, sin) and end 2
                                ' the opposite; for example, F = -50 and Beta = 0 give (50, 0,
                                ' -50, 0), which sums to zero.
                                EndForces(1, 1) = Math.Abs(Math.Abs(SegmentForces(Idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(Idx).MaterialType).YieldStrength) * Math.Cos(ElementShapeFunctions.Segments(Idx).Beta)
                                EndForces(2, 1) = Math.Abs(Math.Abs(SegmentForces(Idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(Idx).MaterialType).YieldStrength) * Math.Sin(ElementShapeFunctions.Segments(Idx).Beta)
                                EndForces(3, 1) = -Math.Abs(Math.Abs(SegmentForces(Idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(Idx).MaterialType).YieldStrength) * Math.Cos(ElementShapeFunctions.Segments(Idx).Beta)
                                EndForces(4, 1) = -Math.Abs(Math.Abs(SegmentForces(Idx, 1)) - 0 * ModelData.BeamMaterials(ElementShapeFunctions.Segments(Idx).MaterialType).YieldStrength) * Math.Sin(ElementShapeFunctions.Segments(Idx).Beta)

                                ' ComputeShapeMatrices spreads the end forces into NodalLoads over
                                ' this element's ElemDof entries, which then go through DofMap
                                ' like element forces.
                                Call ComputeShapeMatrices(Idx, EndForces, NodalLoads)

                                For Comp = 1 To ElemDof
                                    If DofMap(Elem, Comp) <> 0 Then
                                        ForceVector(DofMap(Elem, Comp)) = ForceVector(DofMap(Elem, Comp)) + NodalLoads(Comp, 1)
                                    End If
                                Next Comp

                            End If

                            ElementShapeFunctions.Segments(Idx).Yielded = True
                        Else
                            ElementShapeFunctions.Segments(Idx).Yielded = False
                        End If
                    End If

                End If
            Next Idx

        Next Elem

        ' CountLodElem numbers the active non-linear Lod bolts in order, and BoltForces rows
        ' follow that count. SolverState.Grid rows, by contrast, are indexed by the bolt index
        ' Idx.
        CountLodElem = 0

        For Idx = 1 To UBound(ModelData.BoltElements, 1)
            If ModelData.BoltElements(Idx).Stage <= CurrentStage Then

                If ModelData.BoltElements(Idx).Behaviour = "Non Linear" And ModelData.BoltElements(Idx).ModelType = "Lod" Then
                    CountLodElem = CountLodElem + 1

                    If Math.Abs(BoltForces(CountLodElem, 1)) > ModelData.BeamMaterials(ModelData.BoltElements(Idx).MaterialType).YieldStrength Then
                        If ModelData.BoltElements(Idx).Yielded = False Then

                            ' Equal x coordinates would divide by zero, so vertical bolts get pi/2
                            ' (or -pi/2 downward) directly. Angle points from end 1 to end 2, so
                            ' swapping the end points gives the same pair of forces.
                            If ModelData.BoltElements(Idx).XValues(2) - ModelData.BoltElements(Idx).XValues(1) <> 0 Then
                                Angle = Math.Atan2(ModelData.BoltElements(Idx).YValues(2) - ModelData.BoltElements(Idx).YValues(1), ModelData.BoltElements(Idx).XValues(2) - ModelData.BoltElements(Idx).XValues(1))
                            Else
                                ' Math.Sign gives 0 when both ends share the same y as well, so a
                                ' bolt with coincident ends gets angle 0.
                                Angle = Math.Sign(ModelData.BoltElements(Idx).YValues(2) - ModelData.BoltElements(Idx).YValues(1)) * 1.57079635
                            End If

                            ' The same equal-and-opposite end-force pattern as the segments, using
                            ' |BoltForces| with no yield-strength term.
                            EndForces(1, 1) = Math.Abs(Math.Abs(BoltForces(CountLodElem, 1))) * Math.Cos(Angle)
                            EndForces(2, 1) = Math.Abs(Math.Abs(BoltForces(CountLodElem, 1))) * Math.Sin(Angle)
                            EndForces(3, 1) = -Math.Abs(Math.Abs(BoltForces(CountLodElem, 1))) * Math.Cos(Angle)
                            EndForces(4, 1) = -Math.Abs(Math.Abs(BoltForces(CountLodElem, 1))) * Math.Sin(Angle)

                            ' DofCount is twice ElemDof for each Mode. ReDim resizes NodalLoads to
                            ' it without keeping the segment-sized contents, and
                            ' BuildElementMatrices fills it before scattering through Grid row
                            ' Idx.
                            Select Case SolverState.Mode
                                Case 1
                                    DofCount = 12
                                Case 2
                                    DofCount = 24
                                Case 3
                                    DofCount = 16
                                Case 4
                                    DofCount = 32
                            End Select
                            ReDim NodalLoads(DofCount, 1)

                            Call BuildElementMatrices(Idx, EndForces, NodalLoads)

                            For Comp = 1 To DofCount
                                If SolverState.Grid(Idx, Comp) <> 0 Then
                                    ForceVector(SolverState.Grid(Idx, Comp)) = ForceVector(SolverState.Grid(Idx, Comp)) + NodalLoads(Comp, 1)
                                End If
                            Next Comp

                        End If

                        ModelData.BoltElements(Idx).Yielded = True
                    Else
                        ModelData.BoltElements(Idx).Yielded = False
                    End If
                End If

            End If
        Next Idx

        ' GeosyntheticForces rows are indexed directly by Idx; Lookup rows by GeoRow, which counts
        ' every geosynthetic active at CurrentStage, as those rows do.
        Dim GeoRow As Int16 = 0
        For Idx = 1 To UBound(ModelData.GeosyntheticElements, 1)
            If ModelData.GeosyntheticElements(Idx).Stage <= CurrentStage Then
                GeoRow = GeoRow + 1

                If ModelData.GeosyntheticElements(Idx).Behaviour = "Non Linear" Then

                    If Math.Abs(GeosyntheticForces(Idx, 1)) > ModelData.BeamMaterials(ModelData.GeosyntheticElements(Idx).MaterialType).YieldStrength Then
                        If ModelData.GeosyntheticElements(Idx).Yielded = False Then

                            ' Direction comes from the geosynthetic's two node coordinates rather
                            ' than stored end values. Vertical and coincident nodes are handled as
                            ' for bolts.
                            If ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(1)).XCoordinate <> 0 Then
                                Angle = Math.Atan2(ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(1)).YCoordinate, ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(2)).XCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(1)).XCoordinate)
                            Else
                                Angle = Math.Sign(ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(2)).YCoordinate - ModelData.Nodes(ModelData.GeosyntheticElements(Idx).Nodes(1)).YCoordinate) * 1.57079635
                            End If

                            ' The four end forces go straight onto the DOFs in Lookup row GeoRow,
                            ' with no shape-function spread; a Lookup entry of 0 drops that
                            ' component.
                            EndForces(1, 1) = Math.Abs(GeosyntheticForces(Idx, 1)) * Math.Cos(Angle)
                            EndForces(2, 1) = Math.Abs(GeosyntheticForces(Idx, 1)) * Math.Sin(Angle)
                            EndForces(3, 1) = -Math.Abs(GeosyntheticForces(Idx, 1)) * Math.Cos(Angle)
                            EndForces(4, 1) = -Math.Abs(GeosyntheticForces(Idx, 1)) * Math.Sin(Angle)

                            For Comp = 1 To 4
                                If SolverState.Lookup(GeoRow, Comp) <> 0 Then
                                    ForceVector(SolverState.Lookup(GeoRow, Comp)) = ForceVector(SolverState.Lookup(GeoRow, Comp)) + EndForces(Comp, 1)
                                End If
                            Next Comp

                        End If

                        ModelData.GeosyntheticElements(Idx).Yielded = True
                    Else
                        ModelData.GeosyntheticElements(Idx).Yielded = False
                    End If
                End If

            End If
        Next Idx

    End Sub

End Module
