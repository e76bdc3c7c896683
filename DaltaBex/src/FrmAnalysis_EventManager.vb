''' <summary>
''' Turns each progress or status update from the solver into an event for the analysis window, then
''' asks the solver whether the run was interrupted. Every Raise method keeps the same order: event
''' first, check second.
''' </summary>
Public Class FrmAnalysis_EventManager
'*** FrmAnalysis ***

    Public Event ProgressBar4_MinChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar4MinChanged(val As Integer)
        ' Sender is always Nothing, so handlers must tell the bars apart by the event, not by the
        ' sender. With no handler attached, RaiseEvent does nothing, yet the check below still
        ' runs.
        RaiseEvent ProgressBar4_MinChanged_Event(Nothing, val)
        ' The check runs only after every handler has returned, because RaiseEvent calls handlers
        ' synchronously on the calling thread. If a handler throws, the check is skipped and the
        ' exception reaches the caller.
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar4_MaxChanged_Event(sender As Object, val As Integer)
    ''' <summary>
    ''' Values pass through as given. Nothing here keeps min at or below max or val within range.
    ''' </summary>
    Friend Sub RaiseProgressBar4MaxChanged(val As Integer)
        RaiseEvent ProgressBar4_MaxChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar4_ValChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar4ValChanged(val As Integer)
        RaiseEvent ProgressBar4_ValChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event Label4_TextChanged_Event(sender As Object, text As String)
    ''' <summary>
    ''' Text, including Nothing, reaches the handler unchanged.
    ''' </summary>
    Friend Sub RaiseLabel4TextChanged(text As String)
        RaiseEvent Label4_TextChanged_Event(Nothing, text)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar1_MinChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar1MinChanged(val As Integer)
        RaiseEvent ProgressBar1_MinChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar1_MaxChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar1MaxChanged(val As Integer)
        RaiseEvent ProgressBar1_MaxChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar1_ValChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar1ValChanged(val As Integer)
        RaiseEvent ProgressBar1_ValChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar2_MinChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar2MinChanged(val As Integer)
        RaiseEvent ProgressBar2_MinChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar2_MaxChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar2MaxChanged(val As Integer)
        RaiseEvent ProgressBar2_MaxChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar2_ValChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar2ValChanged(val As Integer)
        RaiseEvent ProgressBar2_ValChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event Label2_TextChanged_Event(sender As Object, text As String)
    Friend Sub RaiseLabel2TextChanged(text As String)
        RaiseEvent Label2_TextChanged_Event(Nothing, text)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar3_MinChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar3MinChanged(val As Integer)
        RaiseEvent ProgressBar3_MinChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar3_MaxChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar3MaxChanged(val As Integer)
        RaiseEvent ProgressBar3_MaxChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event ProgressBar3_ValChanged_Event(sender As Object, val As Integer)
    Friend Sub RaiseProgressBar3ValChanged(val As Integer)
        RaiseEvent ProgressBar3_ValChanged_Event(Nothing, val)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

    Public Event Label3_TextChanged_Event(sender As Object, text As String)
    Friend Sub RaiseLabel3TextChanged(text As String)
        RaiseEvent Label3_TextChanged_Event(Nothing, text)
        Solver.ControlloInterruzione() 'qui viene probabilmente chiamato spesso molto spesso
    End Sub

End Class
