' Copies each element's per-node stress and strain results into two shared grids,
' ModelData.ResultGrid2 for stress and ModelData.ResultGrid8 for strain. It also derives, for
' every node, in-plane principal values, their angle and one scalar measure. Element types 2 to 4
' get an extra row that averages their nodes at the element centre. WriteElementResults lays the
' grid out by GlobalName and stage: each element owns a block of rows and each stage owns a band
' of eight columns, so calls for different stages fill side by side. ComputeStressInvariants is
' independent and reduces one four-component stress vector to mean stress, von Mises equivalent
' stress and a Lode angle, returned through its ByRef arguments.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module ElementSolver
	
	
	'---------------------------------------------------------------
	Public Sub WriteElementResults(ByRef elementType As Integer, ByRef elementCount As Integer, ByRef nodeCount As Integer, ByRef stress As Double(,,), ByRef strain As Double(,,), ByRef stage As Integer)
		
		' stress and strain are indexed as (component, GlobalName, node), with components 1 to 4
		' and nodes 1 to nodeCount. Type 1 uses nodeCount rows per element, starting at row
		' (GlobalName-1)*nodeCount+2. The other types use nodeCount+1 rows, the last one being the
		' centre row. Example: type 3, nodeCount 4, GlobalName 3 gives base row (3-1)*5+2 = 12,
		' node rows 12 to 15 and centre row 16.
		Dim i As Short
		Dim j As Short
		Dim x As Integer
		Dim ta As Double(,)
		Dim s As Short
		Dim t As Short
		Dim xi As Double
		Dim eta As Double
		Dim n1 As Double
		Dim n2 As Double
		Dim n3 As Double
		Dim n4 As Double
		
		' ta holds four derived values per node and is reused, first for stress and then for
		' strain. The stress centre row must therefore be written before the strain loop
		' overwrites ta.
		ReDim ta(4, nodeCount)
		' Each stage takes eight columns: s+1..s+4 for raw components and s+5..s+8 for derived
		' values. Stage 1 gives s = 0, so columns 1 to 8; stage 3 gives s = 16, so columns 17 to
		' 24. Column 0 holds the row labels.
		s = 8 * stage - 8
		' t is the shift that places derived values four columns past the raw components of the
		' same stage.
		t = 4
		
		' These shared solver fields are zeroed on every call; nothing later in this routine reads
		' them.
		SolverState.Alpha = 0
		SolverState.Beta = 0
		SolverState.Gamma = 0
		SolverState.Delta = 0
		SolverState.Epsilon = 0
		SolverState.Zeta = 0
		For x = 1 To elementCount
			Select Case elementType
				Case 1
					' Type 1 labels only the first row of its block, with the bare element number,
					' and has no centre row.
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName)
					i = nodeCount
				Case 2
					' Type 2 labels four rows, three node rows and a centre row at offset 3, each
					' with the element number plus a resource string. The hard-coded offset 3
					' lines up with the later centre-row writes at offset nodeCount only when
					' nodeCount is 3.
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					i = nodeCount
				' Types 3 and 4 label five rows, four node rows and a centre row at offset 4,
				' which lines up with the centre writes only when nodeCount is 4.
				Case 3
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18497)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18497)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					i = nodeCount + 1
				Case 4
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18497)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18602)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 1, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18607)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 2, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18516)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18497)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, 0) = CStr(ModelData.LocalElements(x).GlobalName) & ResourceStrings.GetString(18521)
					i = nodeCount + 1
			End Select
			
			' The counter is zero based here, so node j+1 lands on row base+j. The derived-value
			' loops below count from 1 and use j-1 to reach the same row.
			For j = 0 To nodeCount - 1
				If elementType <> 1 Then
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 1) = stress(1, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 2) = stress(2, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 3) = stress(3, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 4) = stress(4, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 1) = strain(1, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 2) = strain(2, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 3) = strain(3, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j, s + 4) = strain(4, ModelData.LocalElements(x).GlobalName, j + 1)
				Else
					' Type 1 uses a stride of nodeCount, so consecutive elements' blocks are
					' adjacent with no centre row between them.
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 1) = stress(1, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 2) = stress(2, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 3) = stress(3, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 4) = stress(4, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 1) = strain(1, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 2) = strain(2, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 3) = strain(3, ModelData.LocalElements(x).GlobalName, j + 1)
					ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j, s + 4) = strain(4, ModelData.LocalElements(x).GlobalName, j + 1)
				End If
			Next j
			Select Case elementType
				Case 2
					' At the triangle centroid xi = eta = 1/3, so each of the three nodes gets
					' weight 1/3 and the centre value is their plain mean; for example, 30, 60 and
					' 90 give 60.
					xi = 1 / 3
					eta = 1 / 3
					For i = 1 To t
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, i + s) = xi * stress(i, ModelData.LocalElements(x).GlobalName, 1) + eta * stress(i, ModelData.LocalElements(x).GlobalName, 2) + (1 - xi - eta) * stress(i, ModelData.LocalElements(x).GlobalName, 3)
					Next i
					For i = 1 To t
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 3, i + s) = xi * strain(i, ModelData.LocalElements(x).GlobalName, 1) + eta * strain(i, ModelData.LocalElements(x).GlobalName, 2) + (1 - xi - eta) * strain(i, ModelData.LocalElements(x).GlobalName, 3)
					Next i
				Case 3
					xi = 0
					eta = 0
					' The bilinear shape functions at xi = eta = 0 all equal 1/4, so the centre
					' value is the mean of four nodes; for example, 10, 20, 30 and 40 give 25.
					' Changing xi or eta would move the sampling point away from the centre.
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					For i = 1 To t
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, i + s) = n1 * stress(i, ModelData.LocalElements(x).GlobalName, 1) + n2 * stress(i, ModelData.LocalElements(x).GlobalName, 2) + n3 * stress(i, ModelData.LocalElements(x).GlobalName, 3) + n4 * stress(i, ModelData.LocalElements(x).GlobalName, 4)
					Next i
					For i = 1 To t
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, i + s) = n1 * strain(i, ModelData.LocalElements(x).GlobalName, 1) + n2 * strain(i, ModelData.LocalElements(x).GlobalName, 2) + n3 * strain(i, ModelData.LocalElements(x).GlobalName, 3) + n4 * strain(i, ModelData.LocalElements(x).GlobalName, 4)
					Next i
				Case 4
					xi = 0
					eta = 0
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					For i = 1 To t
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, i + s) = n1 * stress(i, ModelData.LocalElements(x).GlobalName, 1) + n2 * stress(i, ModelData.LocalElements(x).GlobalName, 2) + n3 * stress(i, ModelData.LocalElements(x).GlobalName, 3) + n4 * stress(i, ModelData.LocalElements(x).GlobalName, 4)
					Next i
					For i = 1 To t
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + 4, i + s) = n1 * strain(i, ModelData.LocalElements(x).GlobalName, 1) + n2 * strain(i, ModelData.LocalElements(x).GlobalName, 2) + n3 * strain(i, ModelData.LocalElements(x).GlobalName, 3) + n4 * strain(i, ModelData.LocalElements(x).GlobalName, 4)
					Next i
				' Type 1 elements get no centre row.
				Case 1
			End Select
			
			' Components 1, 2 and 3 of each node are used here as normal x, normal y and shear;
			' component 4 does not enter the derived values.
			For j = 1 To nodeCount
				' ta(1) is the mean of the two normal components plus the Mohr circle radius, and
				' ta(2) below is the mean minus it. Example: sx = 0, sy = 0, txy = 50 gives ta(1)
				' = 50 and ta(2) = -50.
				ta(1, j) = 0.5 * (stress(1, ModelData.LocalElements(x).GlobalName, j) + stress(2, ModelData.LocalElements(x).GlobalName, j)) + 0.5 * System.Math.Sqrt(System.Math.Pow(stress(1, ModelData.LocalElements(x).GlobalName, j) - stress(2, ModelData.LocalElements(x).GlobalName, j), 2) + 4 * System.Math.Pow(stress(3, ModelData.LocalElements(x).GlobalName, j), 2))
				ta(2, j) = 0.5 * (stress(1, ModelData.LocalElements(x).GlobalName, j) + stress(2, ModelData.LocalElements(x).GlobalName, j)) - 0.5 * System.Math.Sqrt(System.Math.Pow(stress(1, ModelData.LocalElements(x).GlobalName, j) - stress(2, ModelData.LocalElements(x).GlobalName, j), 2) + 4 * System.Math.Pow(stress(3, ModelData.LocalElements(x).GlobalName, j), 2))
				' The guard avoids dividing by zero when the two normal components are equal. In
				' that case the angle is set to 0 whatever the shear, so the pure-shear example
				' above gets 0.
				If (stress(1, ModelData.LocalElements(x).GlobalName, j) - stress(2, ModelData.LocalElements(x).GlobalName, j)) <> 0 Then
					' Atan returns values within ±90 degrees, so after halving the angle lies
					' strictly between -45 and 45 degrees, converted from radians with
					' 180/3.1415927. Example: sx = 100, sy = 0, txy = 50 gives atan(1), which is
					' 45 degrees, and an angle of 22.5.
					ta(3, j) = 0.5 * System.Math.Atan(2 * stress(3, ModelData.LocalElements(x).GlobalName, j) / (stress(1, ModelData.LocalElements(x).GlobalName, j) - stress(2, ModelData.LocalElements(x).GlobalName, j))) * 180 / 3.1415927#
				Else
					ta(3, j) = 0
				End If
				' This expands to sqrt(sx² - sx·sy + sy² + 3·txy²). Example: sx = 100 with no
				' other stress gives 100, while pure shear of 50 gives sqrt(7500), about 86.6.
				ta(4, j) = System.Math.Sqrt(System.Math.Pow(stress(1, ModelData.LocalElements(x).GlobalName, j) + stress(2, ModelData.LocalElements(x).GlobalName, j), 2) - 3 * (stress(1, ModelData.LocalElements(x).GlobalName, j) * stress(2, ModelData.LocalElements(x).GlobalName, j) - System.Math.Pow(stress(3, ModelData.LocalElements(x).GlobalName, j), 2)))
				If elementType <> 1 Then
					i = 1
					Do While i <= 4
						' The derived values go to columns s+5..s+8 in the order major, minor,
						' angle, scalar, on the same row as that node's raw components.
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j - 1, t + i + s) = ta(i, j)
						i = i + 1
					Loop 
				Else
					i = 1
					Do While i <= 4
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j - 1, t + i + s) = ta(i, j)
						i = i + 1
					Loop 
				End If
			Next j
			' Centre derived values average the nodal derived values with the same weights as
			' before. They are not recomputed from the averaged components, so they can differ
			' from the principal values of the centre row's own components. They go to row
			' base+nodeCount.
			Select Case elementType
				Case 2
					xi = 1 / 3
					eta = 1 / 3
					i = 1
					Do While i <= 4
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = xi * ta(i, 1) + eta * ta(i, 2) + (1 - xi - eta) * ta(i, 3)
						i = i + 1
					Loop 
				Case 3
					xi = 0
					eta = 0
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					i = 1
					Do While i <= 4
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = n1 * ta(i, 1) + n2 * ta(i, 2) + n3 * ta(i, 3) + n4 * ta(i, 4)
						i = i + 1
					Loop 
				Case 4
					xi = 0
					eta = 0
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					i = 1
					Do While i <= 4
						ModelData.ResultGrid2((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = n1 * ta(i, 1) + n2 * ta(i, 2) + n3 * ta(i, 3) + n4 * ta(i, 4)
						i = i + 1
					Loop 
				Case 1
			End Select
			
			For j = 1 To nodeCount
				' The same principal-value and angle formulas are applied to strain components 1
				' to 3, overwriting the stress values held in ta.
				ta(1, j) = 0.5 * (strain(1, ModelData.LocalElements(x).GlobalName, j) + strain(2, ModelData.LocalElements(x).GlobalName, j)) + 0.5 * System.Math.Sqrt(System.Math.Pow(strain(1, ModelData.LocalElements(x).GlobalName, j) - strain(2, ModelData.LocalElements(x).GlobalName, j), 2) + 4 * System.Math.Pow(strain(3, ModelData.LocalElements(x).GlobalName, j), 2))
				ta(2, j) = 0.5 * (strain(1, ModelData.LocalElements(x).GlobalName, j) + strain(2, ModelData.LocalElements(x).GlobalName, j)) - 0.5 * System.Math.Sqrt(System.Math.Pow(strain(1, ModelData.LocalElements(x).GlobalName, j) - strain(2, ModelData.LocalElements(x).GlobalName, j), 2) + 4 * System.Math.Pow(strain(3, ModelData.LocalElements(x).GlobalName, j), 2))
				If (strain(1, ModelData.LocalElements(x).GlobalName, j) - strain(2, ModelData.LocalElements(x).GlobalName, j)) <> 0 Then
					ta(3, j) = 0.5 * System.Math.Atan(2 * strain(3, ModelData.LocalElements(x).GlobalName, j) / (strain(1, ModelData.LocalElements(x).GlobalName, j) - strain(2, ModelData.LocalElements(x).GlobalName, j))) * 180 / 3.1415927#
				Else
					ta(3, j) = 0
				End If
				' For strain the fourth value is the Mohr circle radius, equal to half of ta(1)
				' minus ta(2), not the expression used for stress. Example: 0.002, 0 and zero
				' shear give ta(1) = 0.002, ta(2) = 0 and a radius of 0.001.
				ta(4, j) = 0.5 * System.Math.Sqrt(System.Math.Pow(strain(1, ModelData.LocalElements(x).GlobalName, j) - strain(2, ModelData.LocalElements(x).GlobalName, j), 2) + 4 * System.Math.Pow(strain(3, ModelData.LocalElements(x).GlobalName, j), 2))
				
				If elementType <> 1 Then
					i = 1
					Do While i <= 4
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + j - 1, t + i + s) = ta(i, j)
						i = i + 1
					Loop 
				Else
					i = 1
					Do While i <= 4
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * nodeCount + 2 + j - 1, t + i + s) = ta(i, j)
						i = i + 1
					Loop 
				End If
			Next j
			' Strain centre values are averaged from the nodal strain derived values exactly as
			' for stress, into ResultGrid8.
			Select Case elementType
				Case 2
					xi = 1 / 3
					eta = 1 / 3
					i = 1
					Do While i <= 4
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = xi * ta(i, 1) + eta * ta(i, 2) + (1 - xi - eta) * ta(i, 3)
						i = i + 1
					Loop 
				Case 3
					xi = 0
					eta = 0
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					i = 1
					Do While i <= 4
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = n1 * ta(i, 1) + n2 * ta(i, 2) + n3 * ta(i, 3) + n4 * ta(i, 4)
						i = i + 1
					Loop 
				Case 4
					xi = 0
					eta = 0
					n1 = (1 / 4) * (1 - xi) * (1 - eta)
					n2 = (1 / 4) * (1 + xi) * (1 - eta)
					n3 = (1 / 4) * (1 + xi) * (1 + eta)
					n4 = (1 / 4) * (1 - xi) * (1 + eta)
					i = 1
					Do While i <= 4
						ModelData.ResultGrid8((ModelData.LocalElements(x).GlobalName - 1) * (nodeCount + 1) + 2 + nodeCount, t + i + s) = n1 * ta(i, 1) + n2 * ta(i, 2) + n3 * ta(i, 3) + n4 * ta(i, 4)
						i = i + 1
					Loop 
				Case 1
			End Select
		Next x
	End Sub
	
	
	
	'-------------------------------------------------------------
	Public Sub ComputeStressInvariants(ByRef stress As Double(), ByRef meanStress As Double, ByRef equivalentStress As Double, ByRef lodeAngle As Double)
		
		
		' stress(1) to stress(4) are read as sx, sy, txy and sz; index 0 is not read. Only the
		' in-plane shear txy enters the invariants. Mean stress is the average of the three normal
		' components. The equivalent stress is sqrt(((sx-sy)² + (sy-sz)² + (sz-sx)² + 6·txy²) /
		' 2), which is 100 for uniaxial sx = 100.
		Dim t1 As Double
		Dim t2 As Double
		Dim t3 As Double
		
		Dim sx As Double
		Dim sy As Double
		Dim txy As Double
		Dim sz As Double
		
		Dim pp As Double
		Dim sigmam As Double
		
		sx = stress(1)
		sy = stress(2)
		txy = stress(3)
		sz = stress(4)
		
		' MEAN STRESS
		meanStress = (sx + sy + sz) / 3
		
		' EQUIVALENT STRESS
		equivalentStress = System.Math.Sqrt(System.Math.Pow(sx - sy, 2) + System.Math.Pow(sy - sz, 2) + System.Math.Pow(sz - sx, 2) + 6 * System.Math.Pow(txy, 2)) / System.Math.Sqrt(2)
		
		' LODE ANGLE, THE ARGUMENT OF ARCSIN() IS LIMITED TO [-1, 1]
		If equivalentStress <> 0 Then
			' These are the deviatoric normal components, each normal stress minus the mean, so t1
			' + t2 + t3 = 0. Uniaxial sx = 100 gives about 66.67, -33.33 and -33.33.
			t1 = (2 * sx - sy - sz) / 3
			t2 = (2 * sy - sz - sx) / 3
			t3 = (2 * sz - sx - sy) / 3
			' pp is the third deviatoric invariant, the determinant of the deviatoric tensor when
			' xy is the only shear, which expands to t1·t2·t3 - t3·txy². For the uniaxial example
			' it is about 74074.
			pp = t1 * t2 * t3 - t3 * System.Math.Pow(txy, 2)
			' Since q³ = 3√3·J2^1.5, the factor -13.5/q³ equals -(3√3/2)/J2^1.5, giving sin of
			' three times the Lode angle. For the uniaxial example, -13.5·74074/100³ = -1.
			sigmam = -13.5 * pp / System.Math.Pow(equivalentStress, 3)
			' Rounding can push the ratio just past ±1, and Asin would then return NaN instead of
			' an angle.
			If sigmam > 1 Then
				sigmam = 1
			End If
			If sigmam < -1 Then
				sigmam = -1
			End If
			' The result is in radians within [-π/6, π/6]; uniaxial tension gives asin(-1)/3,
			' about -0.5236.
			lodeAngle = System.Math.Asin(sigmam) / 3
		Else
			' Zero equivalent stress, meaning all-equal normal stresses and no shear, would divide
			' by zero above, so the angle is set to 0 instead.
			lodeAngle = 0
		End If
	End Sub
End Module
