Partial Friend Module PlasticAnalysis
    Public Sub AnalysisState(ByRef stepCount As Short, ByRef tolerance As Single, ByRef maxIterations As Short)
        Throw New NotImplementedException()
    End Sub

    Public Function ComputeVectorNorm(ByRef v() As Double, ByRef n As Integer) As Double
        Throw New NotImplementedException()
    End Function

    Public Sub ComputeDeviatoricStress(ByRef stress() As Double, ByRef equivStress As Double, ByRef flow() As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub BuildOuterProductMatrix(ByRef a() As Double, ByRef D(,) As Double, ByRef outer(,) As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub SubtractScaledMatrix(ByRef D(,) As Double, ByRef outer(,) As Double, ByRef denom As Double)
        Throw New NotImplementedException()
    End Sub

    Public Sub ApplyDampedUpdate(ByRef D(,) As Double, ByRef outer(,) As Double, ByRef denom As Double, ByRef yieldValue As Double, ByRef equivStress As Double)
        Throw New NotImplementedException()
    End Sub
End Module
