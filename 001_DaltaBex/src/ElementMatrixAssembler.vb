Friend Module ElementMatrixAssembler
    Public Sub AssembleElement(ByRef elementType As Short, ByRef nGauss As Short, ByRef element As Integer, ByRef coords(,) As Double, ByRef ke(,) As Double, ByRef iopt As Short)
        Throw New NotImplementedException()
    End Sub
End Module
