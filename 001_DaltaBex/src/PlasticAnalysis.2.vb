Partial Friend Module PlasticAnalysis
    Public Sub FillResultTable()
        Throw New NotImplementedException()
    End Sub

    Public Sub BuildNodalOutput()
        Throw New NotImplementedException()
    End Sub

    Public Sub BuildPlasticOutput()
        Throw New NotImplementedException()
    End Sub
End Module
