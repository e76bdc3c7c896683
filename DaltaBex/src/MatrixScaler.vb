''' <summary>
''' Divides every element of a two-dimensional Double array in place; a zero divisor gives Infinity
''' or NaN, not an error.
''' </summary>
Module MatrixScaler
   Public Sub DivideMatrixElements(ByRef Vec(,) As Double, ByVal de As Double)
      Dim i, j As Integer
      For i = 0 To Vec.GetLength(0) - 1
         For j = 0 To Vec.GetLength(1) - 1
            Vec(i, j) = Vec(i, j) / de
         Next j
      Next i
   End Sub
End Module
