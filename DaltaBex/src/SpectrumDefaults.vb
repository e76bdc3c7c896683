' Holds spectrum settings as public module-level state; InitializeDefaults sets the type to Ec8,
' the name to Nothing and every numeric setting to zero.
Imports DaltaBex.Strutture

Module SpectrumDefaults
Public SpectrumType As ESpectrumType
Public SpectrumName As String
Public ScaleFactor As Single
Public MinimumValue As Double
Public MaximumValue As Double
Public LowerBound As Double
Public UpperBound As Double
Public Offset As Double
Public Tolerance As Double

Friend Sub InitializeDefaults()
   SpectrumType = ESpectrumType.Ec8
   SpectrumName = Nothing
   ScaleFactor = 0
   MinimumValue = 0
   MaximumValue = 0
   LowerBound = 0
   UpperBound = 0
   Offset = 0
   Tolerance = 0
End Sub
End Module
