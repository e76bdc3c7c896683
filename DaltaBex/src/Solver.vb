''' <summary>
''' Sets up and runs a finite element analysis whose model, options and result buffers live in
''' stores reached by type name (ModelData, SolverState, ConfigState, AnalysisState,
''' SpectrumDefaults). The constructor must come first: it runs the startup sequence, copies every
''' input into those stores and sizes the result grids from the node, element and stage counts.
''' Calcola then maps the chosen TipiAnalisi to an AnalysisCode. It either goes through Esegui or
''' calls a modal or seismic routine directly, and afterwards releases the grids left empty.
''' GeneraRisultati is called after that to wrap the remaining grids and counts in a
''' RisultatiAnalisi. The stores and the cancellation token are not per instance, so each new Solver
''' overwrites what the previous one set.
''' </summary>
Public Class Solver

    ''' <summary>
    ''' Shared by every instance: Calcola stores its token here and ControlloInterruzione reads it,
    ''' so the token from the latest Calcola is the one checked. Until Calcola runs it holds the
    ''' default token, which never reports cancellation.
    ''' </summary>
    Friend Shared CancelToken As Threading.CancellationToken
    ''' <summary>
    ''' The three event managers are created once for the type. The Get properties below hand every
    ''' Solver instance the same objects, so a handler attached through one instance is seen through
    ''' any other.
    ''' </summary>
    Friend Shared RslEventManager As RSL_EventManager = New RSL_EventManager
    Friend Shared FrmAnalysisEventManager As FrmAnalysis_EventManager = New FrmAnalysis_EventManager
    Friend Shared FrmAnalysisModalEventManager As frmAnalysisModal_EventManager = New frmAnalysisModal_EventManager
    ''' <summary>
    ''' Set once by the constructor. Calcola picks the analysis branch from it and GeneraRisultati
    ''' copies it into the result.
    ''' </summary>
    Private TipoAnalisiCorrente As Solver.TipiAnalisi

    Public ReadOnly Property GetRSLEventManager As RSL_EventManager
        Get
            Return RslEventManager
        End Get
    End Property
    Public ReadOnly Property GetFrmAnalysis_EventManager As FrmAnalysis_EventManager
        Get
            Return FrmAnalysisEventManager
        End Get
    End Property
    Public ReadOnly Property GetFrmAnalysisModal_EventManager As frmAnalysisModal_EventManager
        Get
            Return FrmAnalysisModalEventManager
        End Get
    End Property

    ''' <summary>
    ''' Writes every argument into the stores so that later calls read them from there rather than
    ''' from this instance. Arrays are assigned by reference, not copied, so the element arrays the
    ''' caller passes are the same ones whose yield flags Esegui clears. The arrays are used from
    ''' index 1, so each count is the UBound, and stage-dependent sizes use
    ''' UBound(G_StageConstruction) as the number of stages.
    ''' </summary>
    Public Sub New(ByVal TipoAnalisi As TipiAnalisi,
                    ByVal G_Nodes() As Strutture.Node_Type,
                    ByVal G_Elements() As Strutture.Element_Type,
                    ByVal G_Material() As Strutture.Material_Type,
                    ByVal G_Hydraulic_Material() As Strutture.Hydraulic_Material_Type,
                    ByVal G_Strength_Material() As Strutture.Strength_Material_Type,
                    ByVal G_BeamMaterial() As Strutture.BeamMaterial_Type,
                    ByVal G_StageConstruction() As Strutture.Staged_Type,
                    ByVal G_Geosynthetics() As Strutture.Geosynthetic_Element_Type,
                    ByVal G_BoltElements() As Strutture.Bolt_Element_Type,
                    ByVal G_LinerNodes() As Strutture.NodeLiner_Type,
                    ByVal G_LinerElements() As Strutture.Liner_Element_Type,
                    ByVal G_FixedNodes() As Strutture.FixedNodes_Type,
                    ByVal G_FixedPotentials() As Strutture.FixedPotentials_Type,
                    ByVal G_PrescribedDisplacements() As Strutture.PrescribedDisplacements_Type,
                    ByVal G_Springs() As Strutture.Springs_Type,
                    ByVal G_Staged_Analysis() As Strutture.Staged_Construction_Seismic,
                    ByVal G_Loads() As Strutture.Loads_Type,
                    ByVal G_DistributedLoads() As Strutture.Distributed_Loads_Type,
                    ByVal G_GravitationalLoads() As Strutture.GravitationalLoads,
                    ByVal G_SinkLoads() As Strutture.SinkLoads_Type,
                    ByVal G_GWT() As Strutture.GWT_Type,
                    ByVal Prop As Single(,),
                    ByVal NoRegions As Integer,
                    ByVal LSB As Integer,
                    ByVal ElementType As Short,
                    ByVal GeoStaticStress As Short,
                    ByVal SolutionType As Short,
                    ByVal Stare As Short,
                    ByVal GravityLoads As Boolean,
                    ByVal SteadyState As Boolean,
                    ByVal Penalty_Seepage As Double,
                    ByVal Air_Type As Short,
                    ByVal PorePressureEffect As Boolean,
                    ByVal ResetDisplacementsToZero As Boolean,
                    ByVal PseudoHorizontalAccelerationFactor As Double,
                    ByVal PseudoVerticalAccelerationFactor As Double,
                    ByVal SeismicForceEvaluation As Short,
                    ByVal NMODES As Short,
                    ByVal SeismicModalShape As Short,
                    ByVal AverageInterfaces As Short,
                    ByVal WaterStrategy As Short,
                    ByVal WaterInfluence As Short,
                    ByVal PHI_C_REDUCTION As Short,
                    ByVal LoadIncrement As Double,
                    ByVal MaxIter As Short,
                    ByVal Tol As Single,
                    ByVal NoIncrements As Short,
                    ByVal InitFos As Single,
                    ByVal AdjustLoadFactor As Boolean,
                    ByVal ItersD As Short,
                    ByVal UpdateStiffness As Short,
                    ByVal MohrCoulomb_ReturnAlgorithm As Short,
                    ByVal VonMisses_ReturnAlgorithm As Short,
                    ByVal YieldSurfaceReturnErrorTolerance As Double,
                    ByVal MaxPlasticIterations As Short,
                    ByVal StageStart As Integer,
                    ByVal GWTAnalysis As Boolean,
                    ByVal UnitWeightPoreWater As Double,
                    ByVal noIteration_FreeSurface As Integer,
                    ByVal InsertReactions As Boolean,
                    ByVal PenaltyMass As Double,
                    ByVal SeismicInput As Short,
                    ByVal MaterialBedRock As Short,
                    ByVal Number_OF_EARTHQUAKES As Integer,
                    ByVal RigidBodyDisplacements As Boolean,
                    ByVal RelativeDisplacements As Boolean,
                    ByVal MODEL_MASS_TYPE As Short,
                    ByVal UpdateFrequency As Boolean,
                    ByVal MAXITERATIONS_ELA As Integer,
                    ByVal TOLERANCE_ELA As Double,
                    ByVal ReducingFactor_ELA As Double,
                    ByVal DampingMethod As String,
                    ByVal nDamping As Single,
                    ByVal ETOL As Double,
                    ByVal MAX_ITER As Integer,
                    ByVal Beta_W As Double,
                    ByVal Gamma_W As Double,
                    ByVal THETA As Double,
                    ByVal fk As Double,
                    ByVal fm As Double,
                    ByVal DTIM() As Double,
                    ByVal nStep() As Integer,
                    ByVal SeismicTypeAnalysis As Short,
                    ByVal PGATime() As Single,
                    ByVal GroundAccelerations As List(Of Single()),
                    ByVal G_su_Gmax(,) As Double,
                    ByVal Dynamic_DampingRatio(,) As Double,
                    ByVal Dynamic_EffectiveShearStrain(,) As Double,
                    ByVal G_PrescribedAccelerations() As Strutture.PrescribedAccelerations_Type,
                    ByVal G_AbsorbentBoundaries() As Strutture.AbsorbentBoundary_Type,
                    ByVal G_DynamicLoads() As Strutture.Loads_Type,
                    ByVal MonitorisedNodes() As Short,
                    ByVal SpectrumType As Strutture.ESpectrumType,
                    ByVal frm_ModalAnalysis_Combo1_Text As String,
                    ByVal F0spectrum As Single,
                    ByVal SoilFactor As Double,
                    ByVal TBSpectrum As Double,
                    ByVal TCSpectrum As Double,
                    ByVal TDSpectrum As Double,
                    ByVal ViscousDampingFactor As Double,
                    ByVal DesignAG As Double,
                    ByVal backup_Frm_GroundWaterTable_VSFlexGrid2(,) As Object
                    )

        ' Kept ahead of every assignment, so any store field it sets that is also assigned below
        ' ends up with the argument value.
        Startup.RunStartupSequence()
        TipoAnalisiCorrente = TipoAnalisi
        'Inizializzazione strutture
        ModelData.Nodes = G_Nodes
        ModelData.Elements = G_Elements
        ModelData.Materials = G_Material
        ModelData.HydraulicMaterials = G_Hydraulic_Material
        ModelData.StrengthMaterials = G_Strength_Material
        ModelData.BeamMaterials = G_BeamMaterial
        ModelData.Stages = G_StageConstruction
        ModelData.GeosyntheticElements = G_Geosynthetics
        ModelData.BoltElements = G_BoltElements
        ModelData.NodeLiners = G_LinerNodes
        ModelData.LinerElements = G_LinerElements
        ModelData.FixedNodes = G_FixedNodes
        ModelData.FixedPotentials = G_FixedPotentials
        ModelData.Springs = G_Springs
        ModelData.PrescribedDisplacements = G_PrescribedDisplacements
        ModelData.Loads = G_Loads
        ModelData.SeismicStages = G_Staged_Analysis
        ModelData.DistributedLoads = G_DistributedLoads
        ModelData.GravitationalLoads = G_GravitationalLoads
        ModelData.SinkLoads = G_SinkLoads
        ModelData.GwtData = G_GWT
        SolverState.Matrix = Prop
        SolverState.NoRegions = NoRegions
        SolverState.LSB = LSB
        ' ElementType is kept as SolverState.Mode, which GeneraRisultati returns as ElementType
        ' and which the grid sizing below switches on.
        SolverState.Mode = ElementType
        SolverState.GeoStaticStress = GeoStaticStress
        SolverState.SolutionType = SolutionType
        SolverState.Stare = Stare
        SolverState.GravityLoads = GravityLoads
        SolverState.SteadyState = SteadyState
        SolverState.Penalty_Seepage = Penalty_Seepage
        SolverState.Air_Type = Air_Type
        SolverState.PorePressureEffect = PorePressureEffect
        SolverState.ResetDisplacementsToZero = ResetDisplacementsToZero
        ConfigState.PseudoHorizontalAccelerationFactor = PseudoHorizontalAccelerationFactor
        ConfigState.PseudoVerticalAccelerationFactor = PseudoVerticalAccelerationFactor
        ConfigState.SeismicForceEvaluation = SeismicForceEvaluation
        ConfigState.NMODES = NMODES
        ConfigState.SeismicModalShape = SeismicModalShape
        ConfigState.AverageInterfaces = AverageInterfaces
        ConfigState.WaterStrategy = WaterStrategy
        ConfigState.WaterInfluence = WaterInfluence
        ' Per-stage column counts: Stare = 3 gives 8 and 7 columns, any other value 7 and 6. With
        ' UBound(G_StageConstruction) = 3, Stare = 3 yields Counter1 = Counter2 = 24 and Counter3
        ' = Counter4 = 21, otherwise 21 and 18. Seismic and dynamic runs recompute these further
        ' down.
        If Stare = 3 Then
            ModelData.Counter1 = 8 * UBound(G_StageConstruction)
            ModelData.Counter3 = 7 * UBound(G_StageConstruction)
            ModelData.Counter2 = 8 * UBound(G_StageConstruction)
            ModelData.Counter4 = 7 * UBound(G_StageConstruction)
        Else
            ModelData.Counter1 = 7 * UBound(G_StageConstruction)
            ModelData.Counter3 = 6 * UBound(G_StageConstruction)
            ModelData.Counter2 = 7 * UBound(G_StageConstruction)
            ModelData.Counter4 = 6 * UBound(G_StageConstruction)
        End If
        ' Two columns per stage, so 6 for three stages. It is the column bound of MatrixB below
        ' unless a seismic or dynamic run reallocates MatrixB.
        ModelData.Counter5 = 2 * UBound(G_StageConstruction)
        SolverState.NoRegions = NoRegions
        ConfigState.PHI_C_REDUCTION = PHI_C_REDUCTION
        SolverState.LoadIncrement = LoadIncrement
        SolverState.MaxIter = MaxIter
        SolverState.Tol = Tol
        SolverState.NoIncrements = NoIncrements
        SolverState.InitFos = InitFos
        SolverState.AdjustLoadFactor = AdjustLoadFactor
        ' ItersD feeds both Code here and Height further down.
        SolverState.Code = ItersD
        ConfigState.UpdateStiffness = UpdateStiffness
        ConfigState.MohrCoulomb_ReturnAlgorithm = MohrCoulomb_ReturnAlgorithm
        ConfigState.VonMisses_ReturnAlgorithm = VonMisses_ReturnAlgorithm
        SolverState.YieldSurfaceReturnErrorTolerance = YieldSurfaceReturnErrorTolerance
        SolverState.MaxPlasticIterations = MaxPlasticIterations
        ' CShort raises an OverflowException for values above 32767, here and in the other CShort
        ' conversions, so an oversized value stops the constructor at that point.
        ConfigState.StageStart = CShort(StageStart)
        ConfigState.GWTAnalysis = GWTAnalysis
        SolverState.UnitWeightPoreWater = UnitWeightPoreWater
        SolverState.noIteration_FreeSurface = CShort(noIteration_FreeSurface)
        ' Counts are upper bounds, matching the loops from 1 in Esegui. An array holding only
        ' index 0 gives a count of 0.
        SolverState.NodeCount = UBound(G_Nodes)
        SolverState.ElementCount = UBound(G_Elements)
        SolverState.FixedNodeCount = CShort(UBound(G_FixedNodes))
        SolverState.SpringCount = CShort(UBound(G_Springs))
        SolverState.LoadCount = CShort(UBound(G_Loads))
        SolverState.PrescribedCount = CShort(UBound(G_PrescribedDisplacements))
        SolverState.DistributedLoadCount = CShort(UBound(G_DistributedLoads))
        SolverState.Height = ItersD
        ' A passed grid is reused as ResultGrid16, so water-table values from an earlier run carry
        ' into this one. Otherwise a fresh grid is made: with NodeCount 10 and UBound 3 stages,
        ' rows run 0 to 12 and columns 0 to 4.
        If backup_Frm_GroundWaterTable_VSFlexGrid2 IsNot Nothing Then
            ModelData.ResultGrid16 = backup_Frm_GroundWaterTable_VSFlexGrid2
        Else
            ModelData.ResultGrid16 = New Object(SolverState.NodeCount + 2, UBound(G_StageConstruction) + 1) {}
        End If

        ' Fixed 18 by 15 table. Esegui writes the node, element and LSB counts into rows 1 to 3 of
        ' column 1, and this grid is not part of what GeneraRisultati returns.
        ModelData.ResultGrid1 = New Object(17, 14) {}

        ' Rows 0 to NodeCount + 1 and columns 0 to Counter5. With NodeCount 10 and three stages
        ' that is 12 by 7.
        ModelData.MatrixB = New Double(SolverState.NodeCount + 1, ModelData.Counter5) {}
        ' The "+ 1" bound gives rows 0 to UBound + 1. For UBound 10 that is 12 rows, and with
        ' UBound 3 stages the columns run 0 to 12.
        ModelData.ResultGrid13 = New Object(UBound(G_Geosynthetics) + 1, 4 * UBound(G_StageConstruction)) {}
        ModelData.ResultGrid6 = New Object(UBound(G_Geosynthetics) + 1, 2 * UBound(G_StageConstruction)) {}
        ModelData.ResultGrid14 = New Object(UBound(G_BoltElements) + 1, 4 * UBound(G_StageConstruction)) {}
        ModelData.ResultGrid7 = New Object(UBound(G_BoltElements) + 1, 2 * UBound(G_StageConstruction)) {}
        ' ResultGrid10 gets eight rows beyond NodeCount plus 1 and 7 columns per stage. The liner
        ' grids 11 and 5 use 6 columns per stage, and the geosynthetic and bolt grids 4 or 2.
        ModelData.ResultGrid10 = New Object(SolverState.NodeCount + 9, 7 * UBound(G_StageConstruction)) {}
        ModelData.ResultGrid11 = New Object(UBound(G_LinerElements) + 1, 6 * UBound(G_StageConstruction)) {}
        ModelData.ResultGrid5 = New Object(UBound(G_LinerElements) + 1, 6 * UBound(G_StageConstruction)) {}
        ' Only rows 0 and 1. The column bound is 4 per stage minus 1, so three stages give columns
        ' 0 to 11, and zero stages give a bound of -1, an empty second dimension.
        ModelData.ResultGrid18 = New Object(1, 4 * UBound(G_StageConstruction) - 1) {}

        ' These column bounds are fixed at 8 and 7 per stage whatever Stare is, unlike Counter1 to
        ' Counter4 above.
        Dim ColStresses As Integer = 8 * UBound(G_StageConstruction)
        Dim ColStressesWater As Integer = 8 * UBound(G_StageConstruction)
        Dim ColGaussStresses As Integer = 7 * UBound(G_StageConstruction)
        Dim ColGaussStressesWater As Integer = 7 * UBound(G_StageConstruction)

        'INIZIALIZZO STRUTTURE monitoraggio
        Select Case ElementType
            Case 1
                ModelData.ResultGrid2 = New Object(SolverState.ElementCount + 1, ColStresses) {}
                ModelData.ResultGrid8 = New Object(SolverState.ElementCount + 1, ColStressesWater) {}

                ModelData.ResultGrid3 = New Object(3 * SolverState.ElementCount + 1, ColGaussStresses) {}
                ModelData.ResultGrid9 = New Object(3 * SolverState.ElementCount + 1, ColGaussStressesWater) {}

            Case 2
                ModelData.ResultGrid2 = New Object(4 * SolverState.ElementCount + 1, ColStresses) {}
                ModelData.ResultGrid8 = New Object(4 * SolverState.ElementCount + 1, ColStressesWater) {}

                ModelData.ResultGrid3 = New Object(6 * SolverState.ElementCount + 1, ColGaussStresses) {}
                ModelData.ResultGrid9 = New Object(6 * SolverState.ElementCount + 1, ColGaussStressesWater) {}

            Case 3 ' Quadrangolare axisimmetrico
                ModelData.ResultGrid2 = New Object(5 * SolverState.ElementCount + 1, ColStresses) {}
                ModelData.ResultGrid8 = New Object(5 * SolverState.ElementCount + 1, ColStressesWater) {}

                ModelData.ResultGrid3 = New Object(4 * SolverState.ElementCount + 1, ColGaussStresses) {}
                ModelData.ResultGrid9 = New Object(4 * SolverState.ElementCount + 1, ColGaussStressesWater) {}
            Case 4
                ModelData.ResultGrid2 = New Object(5 * SolverState.ElementCount + 1, ColStresses) {}
                ModelData.ResultGrid8 = New Object(5 * SolverState.ElementCount + 1, ColStressesWater) {}

                ModelData.ResultGrid3 = New Object(8 * SolverState.ElementCount + 1, ColGaussStresses) {}
                ModelData.ResultGrid9 = New Object(8 * SolverState.ElementCount + 1, ColGaussStressesWater) {}
            Case 0
                ModelData.ResultGrid2 = New Object(1, ColStresses) {}
                ModelData.ResultGrid8 = New Object(1, ColStressesWater) {}

                ModelData.ResultGrid3 = New Object(1, ColGaussStresses) {}
                ModelData.ResultGrid9 = New Object(1, ColGaussStressesWater) {}
        End Select
        SolverState.InsertReactions = InsertReactions
        SolverState.PenaltyMass = PenaltyMass
        SolverState.SeismicInput = SeismicInput
        SolverState.MaterialBedRock = MaterialBedRock
        ' Narrowed to Short for the stored count, while the counter formulas below use the Integer
        ' argument directly.
        SolverState.EarthquakeCount = CShort(Number_OF_EARTHQUAKES)
        SolverState.RigidBodyDisplacements = RigidBodyDisplacements
        SolverState.RelativeDisplacements = RelativeDisplacements
        ConfigState.MODEL_MASS_TYPE = MODEL_MASS_TYPE
        SolverState.UpdateFrequency = UpdateFrequency
        SolverState.MAXITERATIONS_ELA = CShort(MAXITERATIONS_ELA)
        SolverState.TOLERANCE_ELA = TOLERANCE_ELA
        SolverState.ReducingFactor_ELA = ReducingFactor_ELA
        SolverState.DampingMethod = DampingMethod
        SolverState.nDamping = nDamping
        ConfigState.ETOL = ETOL
        ConfigState.MAX_ITER = MAX_ITER
        SolverState.Beta_W = Beta_W
        SolverState.Gamma_W = Gamma_W
        ' Each of these arguments lands in an AnalysisState field under a different name: THETA in
        ' Tolerance, fk in TimeStep, fm in Damping, DTIM in NodalForces, nStep in ElementStages,
        ' PGATime in Thicknesses and the three curve tables in the Curve fields. Trace them by the
        ' target field.
        AnalysisState.Tolerance = THETA
        AnalysisState.TimeStep = fk
        AnalysisState.Damping = fm
        AnalysisState.NodalForces = DTIM
        AnalysisState.ElementStages = nStep
        SolverState.SeismicTypeAnalysis = SeismicTypeAnalysis
        AnalysisState.Thicknesses = PGATime
        AnalysisState.SoilLayers = GroundAccelerations
        AnalysisState.CurveStress = G_su_Gmax
        AnalysisState.CurveStrain = Dynamic_DampingRatio
        AnalysisState.CurveBreakpoints = Dynamic_EffectiveShearStrain
        ModelData.PrescribedAccelerations = G_PrescribedAccelerations
        ModelData.AbsorbentBoundaries = G_AbsorbentBoundaries
        ModelData.ExtraLoads = G_DynamicLoads
        SolverState.MonitorisedNodes = MonitorisedNodes
        ' Drift takes DTIM(1), the first entry counted from 1, only when DTIM has an index above
        ' 0. An empty or single-entry array leaves Drift as it was.
        If UBound(DTIM) > 0 Then
            SolverState.Drift = DTIM(1)
        End If


        ' For seismic and dynamic runs the counters set above are overwritten. They use stages
        ' plus earthquakes minus one, with 7 and 6 columns, or 8 and 7 with Stare = 3. With UBound 3 and 2
        ' earthquakes, Counter1 = 7 * 4 = 28 and Counter3 = 24. MatrixB is reallocated with 2 *
        ' earthquakes as its column bound.
        If TipoAnalisi = TipiAnalisi.SeismicAnalysis_ConstantDamping OrElse TipoAnalisi = TipiAnalisi.SeismicAnalysis_VariableDamping OrElse TipoAnalisi = TipiAnalisi.DynamicAnalysis Then
            ModelData.Counter1 = If(Stare = 3, 8, 7) * (UBound(G_StageConstruction) + Number_OF_EARTHQUAKES - 1)
            ModelData.Counter3 = If(Stare = 3, 7, 6) * (UBound(G_StageConstruction) + Number_OF_EARTHQUAKES - 1)
            ModelData.Counter2 = If(Stare = 3, 8, 7) * (UBound(G_StageConstruction) + Number_OF_EARTHQUAKES - 1)
            ModelData.Counter4 = If(Stare = 3, 7, 6) * (UBound(G_StageConstruction) + Number_OF_EARTHQUAKES - 1)

            ModelData.MatrixB = New Double(SolverState.NodeCount + 1, 2 * Number_OF_EARTHQUAKES) {}
        End If

        ' Spectrum arguments are stored in SpectrumDefaults fields with other names. For example,
        ' SoilFactor goes to MinimumValue, TBSpectrum to MaximumValue and DesignAG to Tolerance.
        SpectrumDefaults.SpectrumType = SpectrumType
        SpectrumDefaults.SpectrumName = frm_ModalAnalysis_Combo1_Text
        SpectrumDefaults.ScaleFactor = F0spectrum
        SpectrumDefaults.MinimumValue = SoilFactor
        SpectrumDefaults.MaximumValue = TBSpectrum
        SpectrumDefaults.LowerBound = TCSpectrum
        SpectrumDefaults.UpperBound = TDSpectrum
        SpectrumDefaults.Offset = ViscousDampingFactor
        SpectrumDefaults.Tolerance = DesignAG

        ' Modal grids are sized from NMODES and the stage count. With NMODES 3 and UBound 2
        ' stages, NStages = 6 - 2 + 6 * 1 = 10, so ResultGrid17 gets column bound 12 and rows up
        ' to NodeCount + 3.
        If TipoAnalisi = Solver.TipiAnalisi.ModalAnalysis Then

            Dim NStages As Integer = 2 * NMODES - 2 + (2 * NMODES * (UBound(G_StageConstruction) - 1))
            ModelData.ResultGrid17 = New Object(SolverState.NodeCount + 3, 2 + NStages) {}

            ' Same formula as NStages, so MatrixA and ResultGrid17 share the column bound 2 + 10 =
            ' 12 in the example above, while MatrixA has one row fewer.
            Dim NVARP As Integer = 2 * NMODES - 2 + (2 * NMODES * (UBound(G_StageConstruction) - 1))
            ModelData.MatrixA = New Double(SolverState.NodeCount + 2, 2 + NVARP) {}

            Dim NumAttivazioni As Short = CShort(UBound(G_LinerElements))
            Dim Rig As Integer = 0
            ' With no liner elements (UBound 0), ResultGrid15 keeps row bound 2. Otherwise it gets
            ' the liner count plus 4, so 5 liners give 9. Its column bound is 6 per mode per stage
            ' plus 1, which is 37 for 3 modes and 2 stages.
            If NumAttivazioni = 0 Then
                Rig = 2
            Else
                Rig = UBound(G_LinerElements) + 4
            End If
            Dim Col As Integer
            Col = 6 * NMODES * UBound(G_StageConstruction) + 1

            ModelData.ResultGrid15 = New Object(Rig, Col) {}
        End If

        ' Reset to a one-slot array on every construction, so bolt segments from an earlier run
        ' are not handed to GeneraRisultati.
        ElementShapeFunctions.Segments = New Strutture.BoltSegments(0) {}
    End Sub
    ''' <summary>
    ''' The lists are reset before dispatch so nothing from an earlier run reaches GeneraRisultati.
    ''' The AnalysisCode set in each Case selects the branch that Esegui takes.
    ''' </summary>
    Public Sub Calcola(ByVal token As Threading.CancellationToken)
        ' Stored in the shared field before any analysis starts, so routines that call
        ' ControlloInterruzione during this run test this token.
        CancelToken = token
        ' MatrixList and GridList go back to Nothing, while VectorList starts as an empty list. An
        ' analysis that fills none of them therefore returns a Nothing time-history list but an
        ' empty StageElementCSR.
        ModelData.MatrixList = Nothing
        ModelData.GridList = Nothing
        ModelData.VectorList = New List(Of Double())
        ' The nonlinear and steady-state cases run through Esegui. The modal, seismic and dynamic
        ' cases call their routines directly but still set AnalysisCode, so GeneraRisultati
        ' reports it. The two NOT_IMPLEMENTED values match no Case, so only the cleanup runs for
        ' them.
        Select Case TipoAnalisiCorrente
            Case Solver.TipiAnalisi.LinearAnalysis
                SolverState.AnalysisCode = 1
                Call Esegui()
            Case Solver.TipiAnalisi.NonlinearAnalysis_BearingCapacity
                SolverState.AnalysisCode = 2
                Call Esegui()
            Case Solver.TipiAnalisi.NonlinearAnalysis_SlopeStability
                SolverState.AnalysisCode = 3
                Call Esegui()
            Case Solver.TipiAnalisi.NonlinearAnalysis_StagedConstruction
                SolverState.AnalysisCode = 6
                Call Esegui()
            Case Solver.TipiAnalisi.ModalAnalysis
                SolverState.AnalysisCode = 7
                ' Mass type, ETOL and NMODES come straight from ConfigState as the constructor
                ' stored them.
                Call SpectrumSolver.RunAnalysis(ConfigState.MODEL_MASS_TYPE, ConfigState.ETOL, ConfigState.NMODES)
            Case Solver.TipiAnalisi.SeismicAnalysis_VariableDamping
                SolverState.AnalysisCode = 8
                Call AnalysisState.SubSeismicAnalysis_VarDamping(ConfigState.MODEL_MASS_TYPE)
            Case Solver.TipiAnalisi.SeismicAnalysis_ConstantDamping
                SolverState.AnalysisCode = 9
                Call AnalysisState.SubSeismicAnalysis_ConstantDamping(ConfigState.MODEL_MASS_TYPE)
            Case Solver.TipiAnalisi.DynamicAnalysis
                SolverState.AnalysisCode = 10
                ' Calls the same routine as the variable-damping case; within Calcola the two
                ' differ only in the AnalysisCode set just before.
                Call AnalysisState.SubSeismicAnalysis_VarDamping(ConfigState.MODEL_MASS_TYPE)
            ' AnalysisCode 7 here reaches BuildPlasticOutput through Esegui. The ModalAnalysis case uses
            ' the same 7 but never calls Esegui.
            Case Solver.TipiAnalisi.SteadyStateAnalysisFull
                SolverState.AnalysisCode = 7
                Call Esegui()
            Case Solver.TipiAnalisi.SteadyStateAnalysisPartial
                SolverState.AnalysisCode = 4
                Call Esegui()
            Case Solver.TipiAnalisi.SteadyStateAnalisys_OnlyGWT
                SolverState.AnalysisCode = 0
                Call Esegui()
        End Select
        'Elimino gli oggetti
        CancellaOggetti()

    End Sub
    ''' <summary>
    ''' Releases each grid whose cells are all Nothing, or, for MatrixA and MatrixB, all zero. Any
    ''' grid holding at least one value is kept, so filled results stay available to
    ''' GeneraRisultati. A matrix that the run left entirely at zero is released as well, and grids
    ''' already Nothing stay Nothing.
    ''' </summary>
    Private Sub CancellaOggetti()

        If Not VerificaNull(ModelData.ResultGrid1) Then ModelData.ResultGrid1 = Nothing

        If Not VerificaNull(ModelData.ResultGrid1) Then ModelData.ResultGrid1 = Nothing

        If Not VerificaNull(ModelData.ResultGrid2) Then ModelData.ResultGrid2 = Nothing

        If Not VerificaNull(ModelData.ResultGrid3) Then ModelData.ResultGrid3 = Nothing

        If Not VerificaNull(ModelData.ResultGrid4) Then ModelData.ResultGrid4 = Nothing

        If Not VerificaNull(ModelData.ResultGrid5) Then ModelData.ResultGrid5 = Nothing

        If Not VerificaNull(ModelData.ResultGrid6) Then ModelData.ResultGrid6 = Nothing

        If Not VerificaNull(ModelData.ResultGrid7) Then ModelData.ResultGrid7 = Nothing

        If Not VerificaNull(ModelData.ResultGrid8) Then ModelData.ResultGrid8 = Nothing

        If Not VerificaNull(ModelData.ResultGrid9) Then ModelData.ResultGrid9 = Nothing

        If Not VerificaNull_Double(ModelData.MatrixA) Then ModelData.MatrixA = Nothing

        If Not VerificaNull_Double(ModelData.MatrixB) Then ModelData.MatrixB = Nothing

        If Not VerificaNull(ModelData.ResultGrid10) Then ModelData.ResultGrid10 = Nothing

        If Not VerificaNull(ModelData.ResultGrid11) Then ModelData.ResultGrid11 = Nothing

        If Not VerificaNull(ModelData.ResultGrid12) Then ModelData.ResultGrid12 = Nothing

        If Not VerificaNull(ModelData.ResultGrid13) Then ModelData.ResultGrid13 = Nothing

        If Not VerificaNull(ModelData.ResultGrid14) Then ModelData.ResultGrid14 = Nothing

        If Not VerificaNull(ModelData.ResultGrid15) Then ModelData.ResultGrid15 = Nothing

        If Not VerificaNull(ModelData.ResultGrid16) Then ModelData.ResultGrid16 = Nothing

        If Not VerificaNull(ModelData.ResultGrid17) Then ModelData.ResultGrid17 = Nothing


    End Sub
    ''' <summary>
    ''' Returns True as soon as any cell is not Nothing, scanning row by row and leaving both loops
    ''' on the first hit. A Nothing grid, a grid with a zero-length dimension, or a grid whose cells
    ''' are all Nothing gives False.
    ''' </summary>
    Private Function VerificaNull(ByVal grid(,) As Object) As Boolean
        Dim i, j, Si, Sj As Integer
        Dim sFound As Boolean
        If Not grid Is Nothing Then
            Si = grid.GetLength(0) - 1
            For i = 0 To Si
                Sj = grid.GetLength(1) - 1
                For j = 0 To Sj
                    If grid(i, j) IsNot Nothing Then
                        sFound = True
                        Exit For
                    End If
                Next j
                If sFound Then Exit For
            Next i
        Else
            sFound = False
        End If

        Return sFound

    End Function
    ''' <summary>
    ''' Same scan as VerificaNull, with a non-zero test in place of the Nothing test. A 2 by 2
    ''' matrix whose only non-zero value sits at (1, 0) returns True after visiting three cells.
    ''' </summary>
    Private Function VerificaNull_Double(ByVal grid(,) As Double) As Boolean
        Dim i, j, Si, Sj As Integer
        Dim sFound As Boolean
        If Not grid Is Nothing Then
            Si = grid.GetLength(0) - 1
            For i = 0 To Si
                Sj = grid.GetLength(1) - 1
                For j = 0 To Sj
                    If grid(i, j) <> 0 Then
                        sFound = True
                        Exit For
                    End If
                Next j
                If sFound Then Exit For
            Next i
        Else
            sFound = False
        End If

        Return sFound

    End Function
    ''' <summary>
    ''' Runs the analyses that share the static pipeline, choosing the branch from the AnalysisCode
    ''' set by Calcola. It relies on the constructor's allocations: ResultGrid1 must exist before
    ''' the writes below, and the element arrays are those stored there.
    ''' </summary>
    Private Sub Esegui()
        Dim I As Short

        ' Mode 2 needs the region heights found before any stress work
        ' starts.
        If SolverState.GeoStaticStress = 2 Then FiniteElementMath.FindMaxRegionHeight(SolverState.Threshold, ConfigState.StageStart)


        ' Yield flags are cleared at the start of each run, so a run on the same arrays does not
        ' inherit yielding from the previous one. Index 0 is skipped, matching the counts from 1.
        For I = 1 To UBound(ModelData.GeosyntheticElements)
            ModelData.GeosyntheticElements(I).Yielded = False
        Next I


        For I = 1 To UBound(ModelData.BoltElements)
            ModelData.BoltElements(I).Yielded = False
        Next I

        ' These three non-Nothing cells also keep ResultGrid1 from being released by
        ' CancellaOggetti after any run that passes through here.
        ModelData.ResultGrid1(1, 1) = SolverState.NodeCount
        ModelData.ResultGrid1(2, 1) = SolverState.ElementCount
        ModelData.ResultGrid1(3, 1) = SolverState.LSB

        ' Cases 2 and 6 make identical calls. Only the AnalysisCode later reported by
        ' GeneraRisultati tells them apart.
        Select Case SolverState.AnalysisCode
            Case 0
                PlasticAnalysis.FillResultTable()
            Case 1
                SolverState.RunSolver(SolverState.SolutionType)
            Case 2
                ' Values other than 1 or 2 leave cases 2, 3 and 6
                ' without any analysis.
                If ConfigState.WaterStrategy = 2 Then
                    ElementSolver.RunAnalysis(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter)
                ElseIf ConfigState.WaterStrategy = 1 Then
                    PlasticAnalysis.RunAnalysis(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter)
                End If
            Case 3
                If ConfigState.WaterStrategy = 2 Then
                    ' Only the WaterStrategy 2 path receives InitFos. The PlasticitySolver path
                    ' gets the increments, tolerance and iteration limit alone.
                    ElementSolver.RunIteration(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter, SolverState.InitFos)
                ElseIf ConfigState.WaterStrategy = 1 Then
                    PlasticitySolver.RunSolverIterations(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter)
                End If
            Case 4
                PlasticAnalysis.BuildNodalOutput()
            ' Builds the nodal output first and then runs the same solver call as case 1.
            Case 5
                PlasticAnalysis.BuildNodalOutput()
                SolverState.RunSolver(SolverState.SolutionType)
            Case 6
                If ConfigState.WaterStrategy = 2 Then
                    ElementSolver.RunAnalysis(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter)
                ElseIf ConfigState.WaterStrategy = 1 Then
                    PlasticAnalysis.RunAnalysis(SolverState.NoIncrements, SolverState.Tol, SolverState.MaxIter)
                End If
            Case 7
                PlasticAnalysis.BuildPlasticOutput()
        End Select
    End Sub

    ''' <summary>
    ''' Stop point for a running analysis: it throws a plain Exception with a fixed message when the
    ''' shared token reports cancellation and returns otherwise. Being Shared, it can be called from
    ''' any routine without a Solver reference.
    ''' </summary>
    Public Shared Sub ControlloInterruzione()
        If CancelToken.IsCancellationRequested Then
            Throw New Exception("Analysis interrupted by the user.")
        End If
    End Sub

    ''' <summary>
    ''' Wraps the current store contents in a RisultatiAnalisi. Call it after Calcola, so that
    ''' CancellaOggetti has already dropped empty grids, which then arrive as Nothing. The arrays
    ''' are passed by reference, not copied, and ResultGrid1 and ResultGrid15 are not included.
    ''' </summary>
    Public Function GeneraRisultati() As Solver.RisultatiAnalisi
        Return New Solver.RisultatiAnalisi(TipoAnalisiCorrente, SolverState.NodeCount, SolverState.NoRegions, SolverState.ElementCount, SolverState.Mode, SolverState.AnalysisCode, SolverState.Stare, ModelData.ResultGrid2, ModelData.ResultGrid3, ModelData.ResultGrid4, ModelData.ResultGrid5, ModelData.ResultGrid6, ModelData.ResultGrid7, ModelData.ResultGrid8, ModelData.ResultGrid9, ModelData.MatrixB, ModelData.ResultGrid10, ModelData.ResultGrid11, ModelData.ResultGrid12, ModelData.ResultGrid13, ModelData.ResultGrid14, ModelData.ResultGrid16, ConfigState.NMODES, ModelData.ResultGrid18, ModelData.MatrixList, SolverState.EarthquakeCount, ModelData.MatrixA, ModelData.ResultGrid17, ElementShapeFunctions.Segments, ModelData.VectorList)
    End Function

    ''' <summary>
    ''' Read-only bundle of one run's counts and result grids. Because the Solver constructor
    ''' assigns new arrays to the stores, a bundle taken earlier keeps pointing at its own run's
    ''' arrays. The exception is ResultGrid16 when that same array was passed back in as the backup
    ''' grid.
    ''' </summary>
    Public Class RisultatiAnalisi
        Public ReadOnly TipoAnalisi As TipiAnalisi

        ''' <summary>
        ''' Argument order follows GeneraRisultati. The six GaussSTresses grids receive ResultGrid2
        ''' to ResultGrid7, the two Strains grids ResultGrid8 and ResultGrid9, Displacements1
        ''' MatrixB, and Displacements2 to 6 ResultGrid10 to ResultGrid14. GroundWaterTable2 gets
        ''' ResultGrid16, NonlinearRepot ResultGrid18, the time-history list MatrixList,
        ''' SeismicForces MatrixA, ModalShapes ResultGrid17 and stageElementCSR VectorList. ByRef is
        ''' not used to write back; each value is only stored.
        ''' </summary>
        Public Sub New(ByRef TipoAnalisi As TipiAnalisi, ByRef nrNoduri As Integer, ByRef noRegions As Integer, ByRef nrElemente As Integer, ByRef elementType As Short, ByRef analysis As Short, ByRef stare As Short, ByRef frm_GaussSTresses_VSFlexGrid1(,) As Object, ByRef frm_GaussSTresses_VSFlexGrid2(,) As Object, ByRef frm_GaussSTresses_VSFlexGrid3(,) As Object, ByRef frm_GaussSTresses_VSFlexGrid4(,) As Object, ByRef frm_GaussSTresses_VSFlexGrid5(,) As Object, ByRef frm_GaussSTresses_VSFlexGrid6(,) As Object, ByRef frm_Strains_VSFlexGrid1(,) As Object, ByRef frm_Strains_VSFlexGrid2(,) As Object, ByRef frm_Displacements_VSFlexGrid1(,) As Double, ByRef frm_Displacements_VSFlexGrid2(,) As Object, ByRef frm_Displacements_VSFlexGrid3(,) As Object, ByRef frm_Displacements_VSFlexGrid4(,) As Object, ByRef frm_Displacements_VSFlexGrid5(,) As Object, ByRef frm_Displacements_VSFlexGrid6(,) As Object, ByRef frm_GroundWaterTable_VSFlexGrid2(,) As Object, ByRef nMODES As Short, ByRef Frm_NonlinearRepot_VSFlexGrid1(,) As Object, ByRef frm_TimeHistoryNodes_Grids_ind0 As List(Of Double(,)), ByRef Number_OF_EARTHQUAKES As Short, ByRef frm_SeismicForces_VSFlexGrid1(,) As Double, ByRef frm_ModalShapes_VSFlexGrid1(,) As Object, ByVal G_BoltSegments As Strutture.BoltSegments(), ByRef stageElementCSR As List(Of Double()))
            Me.TipoAnalisi = TipoAnalisi
            Me.Analysis = analysis
            Me.NrNoduri = nrNoduri
            Me.NoRegions = noRegions
            Me.NrElemente = nrElemente
            Me.ElementType = elementType
            Me.Stare = stare
            Me.Frm_GaussSTresses_VSFlexGrid1 = frm_GaussSTresses_VSFlexGrid1
            Me.Frm_GaussSTresses_VSFlexGrid2 = frm_GaussSTresses_VSFlexGrid2
            Me.Frm_GaussSTresses_VSFlexGrid3 = frm_GaussSTresses_VSFlexGrid3
            Me.Frm_GaussSTresses_VSFlexGrid4 = frm_GaussSTresses_VSFlexGrid4
            Me.Frm_GaussSTresses_VSFlexGrid5 = frm_GaussSTresses_VSFlexGrid5
            Me.Frm_GaussSTresses_VSFlexGrid6 = frm_GaussSTresses_VSFlexGrid6
            Me.Frm_Strains_VSFlexGrid1 = frm_Strains_VSFlexGrid1
            Me.Frm_Strains_VSFlexGrid2 = frm_Strains_VSFlexGrid2
            Me.Frm_Displacements_VSFlexGrid1 = frm_Displacements_VSFlexGrid1
            Me.Frm_Displacements_VSFlexGrid2 = frm_Displacements_VSFlexGrid2
            Me.Frm_Displacements_VSFlexGrid3 = frm_Displacements_VSFlexGrid3
            Me.Frm_Displacements_VSFlexGrid4 = frm_Displacements_VSFlexGrid4
            Me.Frm_Displacements_VSFlexGrid5 = frm_Displacements_VSFlexGrid5
            Me.Frm_Displacements_VSFlexGrid6 = frm_Displacements_VSFlexGrid6
            Me.Frm_GroundWaterTable_VSFlexGrid2 = frm_GroundWaterTable_VSFlexGrid2
            Me.NMODES = nMODES
            Me.Frm_NonlinearRepot_VSFlexGrid1 = Frm_NonlinearRepot_VSFlexGrid1
            Me.frm_TimeHistoryNodes_Grids_ind0 = frm_TimeHistoryNodes_Grids_ind0
            Me.Number_OF_EARTHQUAKES = Number_OF_EARTHQUAKES
            Me.Frm_SeismicForces_VSFlexGrid1 = frm_SeismicForces_VSFlexGrid1
            Me.Frm_ModalShapes_VSFlexGrid1 = frm_ModalShapes_VSFlexGrid1
            Me.G_BoltSegments = G_BoltSegments
            Me.StageElementCSR = stageElementCSR
        End Sub

        ''' <summary>
        ''' NrNoduri and NrElemente hold the UBound-based counts from the constructor.
        ''' </summary>
        Public ReadOnly Property NrNoduri As Integer
        Public ReadOnly Property NoRegions As Integer
        Public ReadOnly Property NrElemente As Integer
        Public ReadOnly Property ElementType As Short
        ''' <summary>
        ''' Holds the AnalysisCode, not the TipiAnalisi value, so SteadyStateAnalysisFull reports 7,
        ''' the same code as ModalAnalysis.
        ''' </summary>
        Public ReadOnly Property Analysis As Short
        Public ReadOnly Property Stare As Short
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid1 As Object(,)
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid2 As Object(,)
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid3 As Object(,)
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid4 As Object(,)
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid5 As Object(,)
        Public ReadOnly Property Frm_GaussSTresses_VSFlexGrid6 As Object(,)
        Public ReadOnly Property Frm_Strains_VSFlexGrid1 As Object(,)
        Public ReadOnly Property Frm_Strains_VSFlexGrid2 As Object(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid1 As Double(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid2 As Object(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid3 As Object(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid4 As Object(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid5 As Object(,)
        Public ReadOnly Property Frm_Displacements_VSFlexGrid6 As Object(,)
        Public ReadOnly Property Frm_GroundWaterTable_VSFlexGrid2 As Object(,)
        Public ReadOnly Property NMODES As Short
        Public ReadOnly Property Frm_NonlinearRepot_VSFlexGrid1 As Object(,)
        ''' <summary>
        ''' Nothing unless an analysis assigned ModelData.MatrixList during the run, since Calcola
        ''' clears it first.
        ''' </summary>
        Public ReadOnly Property frm_TimeHistoryNodes_Grids_ind0 As List(Of Double(,))
        Public ReadOnly Property Number_OF_EARTHQUAKES As Short
        Public ReadOnly Property Frm_SeismicForces_VSFlexGrid1 As Double(,)
        Public ReadOnly Property Frm_ModalShapes_VSFlexGrid1 As Object(,)
        Public ReadOnly Property G_BoltSegments As Strutture.BoltSegments()
        ''' <summary>
        ''' Starts each Calcola as an empty list, so it is empty rather than Nothing when the
        ''' analysis leaves it untouched.
        ''' </summary>
        Public ReadOnly Property StageElementCSR As List(Of Double())
    End Class

    ''' <summary>
    ''' Values 1 to 3 and 6 to 10 equal the AnalysisCode set in Calcola. Values 11, 12 and 13 map to
    ''' AnalysisCode 7, 4 and 0.
    ''' </summary>
    Public Enum TipiAnalisi As Integer
        LinearAnalysis = 1
        NonlinearAnalysis_BearingCapacity = 2
        NonlinearAnalysis_SlopeStability = 3
        ''' <summary>
        ''' Calcola has no Case for this value or the next, so a Solver built with either allocates
        ''' its grids but then runs only the cleanup.
        ''' </summary>
        NOT_IMPLEMENTED_4 = 4
        NOT_IMPLEMENTED_5 = 5
        NonlinearAnalysis_StagedConstruction = 6
        ModalAnalysis = 7
        SeismicAnalysis_VariableDamping = 8
        SeismicAnalysis_ConstantDamping = 9
        DynamicAnalysis = 10
        SteadyStateAnalysisFull = 11 'Permette di calcolare le pressioni e tensioni effettive in modo da essere consistenti con le procedure di verifica
        SteadyStateAnalysisPartial = 12 'Permette di calcolare le pressioni e tensioni effettive in modo da essere consistenti con le procedure di verifica
        SteadyStateAnalisys_OnlyGWT = 13 'Permette di calcolare solo gli effetti derivanti dalle falde. Le procedure di verifica andranno applciate per le condizioni statiche e sismiche
    End Enum

End Class
