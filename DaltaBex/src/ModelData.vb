' Holds the whole model as public module-level state: arrays of node, element, material,
' boundary-condition, load and stage records, two Double matrices, eighteen Object grids, lists of
' vectors, matrices and grids, and five integer counters. Nothing here allocates any of them, so
' each stays Nothing until other code assigns it, and readers must either check for Nothing or run
' after whatever fills it. ResetData sets every array, matrix, grid and list back to Nothing and
' every counter to zero, returning the module to its startup state so it can be filled again from
' scratch.
Imports DaltaBex.Strutture

Module ModelData
   Public Const DefaultCapacity As Short = 100
   Public Nodes() As Node_Type
   Public Elements() As Element_Type
   Public GeosyntheticElements() As Geosynthetic_Element_Type
   Public BoltElements() As Bolt_Element_Type
   Public Stages() As Staged_Type
   Public Materials() As Material_Type
   Public HydraulicMaterials() As Hydraulic_Material_Type
   Public StrengthMaterials() As Strength_Material_Type
   Public NodeLiners() As NodeLiner_Type
   Public LinerElements() As Liner_Element_Type
   Public BeamMaterials() As BeamMaterial_Type
   Public FixedNodes() As FixedNodes_Type
   Public FixedPotentials() As FixedPotentials_Type
   Public Springs() As Springs_Type
   Public PrescribedDisplacements() As PrescribedDisplacements_Type
   Public Loads() As Loads_Type
   Public SeismicStages() As Staged_Construction_Seismic
   Public DistributedLoads() As Distributed_Loads_Type
   ''' <summary>
   ''' The element type is written fully qualified because, inside this module, the bare name
   ''' GravitationalLoads would resolve to this field rather than to the structure in Strutture.
   ''' </summary>
   Public GravitationalLoads() As DaltaBex.Strutture.GravitationalLoads
   Public SinkLoads() As SinkLoads_Type
   Public NodeNumbers() As NodeNum_Type
   Public LocalElements() As Local_Element_Type
   Public GwtData() As GWT_Type
   Public ResultGrid1(,) As Object
   Public ResultGrid2(,) As Object
   Public ResultGrid3(,) As Object
   Public ResultGrid4(,) As Object
   Public ResultGrid5(,) As Object
   Public ResultGrid6(,) As Object
   Public ResultGrid7(,) As Object
   Public ResultGrid8(,) As Object
   Public ResultGrid9(,) As Object
   Public MatrixA(,) As Double
   Public MatrixB(,) As Double
   Public ResultGrid10(,) As Object
   Public ResultGrid11(,) As Object
   Public ResultGrid12(,) As Object
   Public ResultGrid13(,) As Object
   Public ResultGrid14(,) As Object
   Public ResultGrid15(,) As Object
   Public ResultGrid16(,) As Object
   Public ResultGrid17(,) As Object
   Public VectorList As List(Of Double())
   ''' <summary>
   ''' Counters are value types, so ResetData sets them to zero rather than Nothing.
   ''' </summary>
   Public Counter1 As Integer
   Public Counter2 As Integer
   Public Counter3 As Integer
   Public Counter4 As Integer
   Public Counter5 As Integer
   Public ResultGrid18(,) As Object
   Public MatrixList As List(Of Double(,))
   Public GridList As List(Of Object(,))
   Public PrescribedAccelerations() As PrescribedAccelerations_Type
   Public AbsorbentBoundaries() As AbsorbentBoundary_Type
   Public ExtraLoads() As Loads_Type

   ''' <summary>
   ''' Only references are dropped: arrays are not erased element by element, so their memory is
   ''' released once no other code still holds them.
   ''' </summary>
   Friend Sub ResetData()
      Nodes = Nothing
      Elements = Nothing
      GeosyntheticElements = Nothing
      BoltElements = Nothing
      Stages = Nothing
      Materials = Nothing
      HydraulicMaterials = Nothing
      StrengthMaterials = Nothing
      NodeLiners = Nothing
      LinerElements = Nothing
      BeamMaterials = Nothing
      FixedNodes = Nothing
      FixedPotentials = Nothing
      Springs = Nothing
      PrescribedDisplacements = Nothing
      Loads = Nothing
      SeismicStages = Nothing
      DistributedLoads = Nothing
      GravitationalLoads = Nothing
      SinkLoads = Nothing
      NodeNumbers = Nothing
      LocalElements = Nothing
      GwtData = Nothing
      ResultGrid1 = Nothing
      ResultGrid2 = Nothing
      ResultGrid3 = Nothing
      ResultGrid4 = Nothing
      ResultGrid5 = Nothing
      ResultGrid6 = Nothing
      ResultGrid7 = Nothing
      ResultGrid8 = Nothing
      ResultGrid9 = Nothing
      MatrixA = Nothing
      MatrixB = Nothing
      ResultGrid10 = Nothing
      ResultGrid11 = Nothing
      ResultGrid12 = Nothing
      ResultGrid13 = Nothing
      ResultGrid14 = Nothing
      ResultGrid15 = Nothing
      ResultGrid16 = Nothing
      ResultGrid17 = Nothing
      Counter1 = 0
      Counter2 = 0
      Counter3 = 0
      Counter4 = 0
      Counter5 = 0
      ResultGrid18 = Nothing
      ' Lists are replaced with Nothing rather than cleared, so code that kept a reference to an
      ' old list still sees its original contents.
      VectorList = Nothing
      MatrixList = Nothing
      GridList = Nothing
      PrescribedAccelerations = Nothing
      AbsorbentBoundaries = Nothing
      ExtraLoads = Nothing
   End Sub
End Module
