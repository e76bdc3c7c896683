''' <summary>
''' Declares the plain value types that hold a finite-element model's data: soil, beam, hydraulic
''' and strength materials; point, distributed, sink and potential loads; boundary conditions;
''' plane, bolt, geosynthetic and liner elements; nodes; and staged-construction records. Most load
''' and boundary records carry a StageStart and StageEnd pair of Short values next to an Integer
''' Name. Structures with array fields allocate those arrays only in their Initialize method. Each
''' instance must therefore be initialized before its arrays are indexed.
''' </summary>
Public Module Strutture
	''' <summary>
	''' No explicit values are given, so Ec8 is 0, ECustom is 1 and ENTC is 2, and a variable of
	''' this enum defaults to Ec8.
	''' </summary>
	Public Enum ESpectrumType
		Ec8
		ECustom
		ENTC
	End Enum
   Public Structure Material_Type
      Public YoungModulus As Double
      Public PoissonRatio As Double
      Public Thickness As Double
      Public Density As Double
      Public K0 As Double
      Public RayleighMass As Double
      Public RayleighStiffness As Double
      Public GMax As Double
      Public G0 As Double
      Public DampingRatio As Double
      Public ShearVelocity As Double
      Public CompressionVelocity As Double
      Public DynamicProperties As String
      ''' <summary>
      ''' Number is a Short, limited to -32768 through 32767, while the element and load records
      ''' below use Integer names.
      ''' </summary>
      Public Number As Short
      Public Name As String
      Public color As Integer
   End Structure
   Public Structure BeamMaterial_Type
      Public YoungModulus As Double
      Public area As Double
      Public InertialMoment As Double
      Public Density As Double
      Public ShearModulus As Double
      Public ShearArea As Double
      Public Number As Short
      Public Name As String
      Public color As Integer
      Public YieldStrength As Double
      Public AlfaR As Double
      Public BetaR As Double
   End Structure
   Public Structure Hydraulic_Material_Type
      Public Permeability_X As Double
      Public Permeability_Y As Double
      Public Number As Short
      Public Name As String
      Public color As Integer
   End Structure
   Public Structure Strength_Material_Type
      Public UndrainedCohesion As Double
      Public Cohesion As Double
      Public FrictionAngle As Double
      Public DilatationAngle As Double
      Public Number As Short
      Public Name As String
      Public color As Integer
      Public FailureCriteria As String
   End Structure
   Public Structure Distributed_Loads_Type
      Public StartLoad As Double
      Public EndLoad As Double
      Public NODE1 As Integer
      Public NODE2 As Integer
      ''' <summary>
      ''' Name here is an Integer, unlike the String Name in the material structures.
      ''' </summary>
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure Loads_Type
      Public XCoordinate As Double
      Public YCoordinate As Double
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure FixedPotentials_Type
      Public Val_Renamed As Double
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
      Public Tip As Short
   End Structure
   Public Structure SinkLoads_Type
      Public Val_Renamed As Double
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure ExcavatedLoads
      Public Name As Integer
      Public XCoordinate As Double
      Public YCoordinate As Double

   End Structure
   Public Structure Springs_Type
      Public XCoordinate As Double
      Public YCoordinate As Double
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure GWT_Type
      Public XCoordinate As Double
      Public YCoordinate As Double
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure FixedNodes_Type
      Public Name As Integer
      ''' <summary>
      ''' DX and DY are kept as strings, so any numeric use needs a conversion by the caller.
      ''' </summary>
      Public DX As String
      Public DY As String
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure PrescribedDisplacements_Type
      Public X As String
      Public Y As String
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
   End Structure
   Public Structure PrescribedAccelerations_Type
      Public XValue As String
      Public YValue As String
      Public Name As Integer
      Public StageStart As Short
      Public StageEnd As Short
      Public TributaryLength As Double
   End Structure
   Public Structure AbsorbentBoundary_Type
      Public XValue As String
      Public YValue As String
      Public Name As Integer
      Public TributaryLength As Double
      Public StageStart As Short
      Public StageEnd As Short
      Public Dirrection As String
   End Structure
   Public Structure Element_Type
      ''' <summary>
      ''' VBFixedArray(8) gives an upper bound of 8, so there are nine slots from 0 through 8. The
      ''' attribute matters only for fixed-length record I/O such as FileGet and FilePut. The field
      ''' stays Nothing until Initialize runs.
      ''' </summary>
      <VBFixedArray(8)> Dim Nodes() As Integer
      Public MaterialType As Short
      Public RegionType As Short
      Public Name As Integer
      Public RegionColor As Integer

      ''' <summary>
      ''' A structure's default value leaves Nodes as Nothing, so this must run on each new instance
      ''' before indexing. ReDim without Preserve also replaces any node numbers already stored with
      ''' zeros.
      ''' </summary>
      Sub Initialize()
         ReDim Nodes(8)
      End Sub
   End Structure
   Public Structure Bolt_Element_Type
      <VBFixedArray(2)> Dim PlaneElement() As Integer
      Public MaterialType As Short
      Public Name As Integer
      Public ModelType As String
      <VBFixedArray(2)> Dim XValues() As Double
      <VBFixedArray(2)> Dim YValues() As Double
      Public Stage As Short
      Public Behaviour As String
      Public Yielded As Boolean

      ''' <summary>
      ''' Gives PlaneElement, YValues and XValues three slots each, indices 0 through 2. New
      ''' Double(2) {} has the same effect as ReDim XValues(2).
      ''' </summary>
      Sub Initialize()
         ReDim PlaneElement(2)
         ReDim YValues(2)
         Me.XValues = New Double(2) {}
      End Sub
   End Structure
   Public Structure Geosynthetic_Element_Type
      <VBFixedArray(2)> Dim Nodes() As Integer
      Public MaterialType As Short
      Public Name As Integer
      Public Stage As Short
      Public Behaviour As String
      Public Yielded As Boolean

      ''' <summary>
      ''' Allocates three zeroed node slots, matching the VBFixedArray(2) bound.
      ''' </summary>
      Sub Initialize()
         ReDim Nodes(2)
      End Sub
   End Structure
   Public Structure Liner_Element_Type
      <VBFixedArray(2)> Dim LNodes() As Integer
      <VBFixedArray(2)> Dim Nodes() As Integer
      Public MaterialType As Short
      Public Name As Integer
      Public ElementType As String
      Public Stage As Short
      ''' <summary>
      ''' Allocates both LNodes and Nodes with three slots each; calling it again clears both
      ''' arrays.
      ''' </summary>
      Sub Initialize()
         ReDim LNodes(2)
         ReDim Nodes(2)
      End Sub
   End Structure
   ''' <summary>
   ''' Links a LocalNode number to a GlobalNode number and stores the node's coordinates.
   ''' </summary>
   Public Structure NodeLiner_Type
      Public LocalNode As Integer
      Public GlobalNode As Integer
      Public XCoordinate As Double
      Public YCoordinate As Double
   End Structure
   ''' <summary>
   ''' Name and GlobalName pair a local element number with a global one, in the same way
   ''' NodeNum_Type pairs node numbers.
   ''' </summary>
   Public Structure Local_Element_Type
      <VBFixedArray(8)> Dim Nodes() As Integer
      Public Name As Integer
      Public GlobalName As Integer
      Sub Initialize()
         ReDim Nodes(8)
      End Sub
   End Structure
   Public Structure Staged_Type
      Public Name As Short
      <VBFixedArray(100)> Dim Region() As String
      ''' <summary>
      ''' Region gets 101 slots, 0 through 100, and each starts as Nothing rather than an empty
      ''' string, so callers must check for Nothing before using a slot.
      ''' </summary>
      Sub Initialize()
         ReDim Region(100)
      End Sub
   End Structure
   ''' <summary>
   ''' Same layout and Initialize rule as Staged_Type: an upper bound of 100 on Region, allocated
   ''' only by Initialize.
   ''' </summary>
   Public Structure GravitationalLoads
      Public Name As Short
      <VBFixedArray(100)> Dim Region() As String
      Sub Initialize()
         ReDim Region(100)
      End Sub
   End Structure
   Public Structure Staged_Construction_Seismic
      Public Name As Short
      Public Action As String
   End Structure
   Public Structure NodeNum_Type
      Public LocalName As Integer
      Public GlobalName As Integer
   End Structure
   Public Structure Node_Type
      Public XCoordinate As Double
      Public YCoordinate As Double
      Public Name As Integer
   End Structure
   ''' <summary>
   ''' Unlike Bolt_Element_Type, this record holds no arrays and needs no Initialize. Its end points
   ''' are stored in scalar fields X1, Y1, X2Coordinate and Y2Coordinate, together with copied
   ''' section properties.
   ''' </summary>
   Public Structure BoltSegments
      Public PlaneElem As Integer
      Public lung As Double
      Public Beta As Double
      Public YoungModulus As Double
      Public area As Double
      Public ShearArea As Double
      Public ShearModulus As Double
      Public InertialMoment As Double
      Public X1 As Double
      Public Y1 As Double
      Public X2Coordinate As Double
      Public Y2Coordinate As Double
      Public Stage As Short
      Public MaterialType As Short
      Public Behaviour As String
      Public Yielded As Boolean
   End Structure
End Module
