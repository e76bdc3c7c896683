''' <summary>
''' Resets element, analysis, model, solver, configuration and stress-extreme state, then
''' initialises spectrum defaults, in that order.
''' </summary>
Module Startup

    Public Sub RunStartupSequence()

        Call ElementShapeFunctions.ResetState()
        Call AnalysisState.ResetState()
        Call ModelData.ResetData()
        Call SolverState.ResetState()
        Call ConfigState.ResetDefaults()
        Call StressRecovery.ResetExtremes()
        Call SpectrumDefaults.InitializeDefaults()

    End Sub

End Module
