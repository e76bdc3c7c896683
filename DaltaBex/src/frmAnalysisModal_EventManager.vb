''' <summary>
''' Forwards progress-bar minimum, maximum and value updates, and label text, to subscribers through
''' four events. Each Friend raise method fires its event and then calls
''' Solver.ControlloInterruzione once all handlers have returned, so every update is also a call
''' into the solver.
''' </summary>
Public Class frmAnalysisModal_EventManager


    Public Event ProgressBar1_MinChanged_Event(ByVal sender As Object, ByVal val As Integer) ' Nomen Omen!
    Friend Overloads Sub RaiseProgressBar1MinChanged(ByVal val As Integer)
        ' Sender is always Nothing, so handlers can only use val.
        RaiseEvent ProgressBar1_MinChanged_Event(Nothing, val)
        ' Controllo Interruzione Analisi Modale
        Solver.ControlloInterruzione()
    End Sub

    Public Event ProgressBar1_MaxChanged_Event(ByVal sender As Object, ByVal val As Integer) ' Nomen Omen!
    Friend Overloads Sub RaiseProgressBar1MaxChanged(ByVal val As Integer)
        RaiseEvent ProgressBar1_MaxChanged_Event(Nothing, val)
        ' Controllo Interruzione Analisi Modale
        Solver.ControlloInterruzione()
    End Sub

    Public Event ProgressBar1_ValChanged_Event(ByVal sender As Object, ByVal val As Integer) ' Nomen Omen!
    Friend Overloads Sub RaiseProgressBar1ValChanged(ByVal val As Integer)
        ' With no subscribers RaiseEvent does nothing, but the following solver call still runs.
        RaiseEvent ProgressBar1_ValChanged_Event(Nothing, val)
        ' Controllo Interruzione Analisi Modale
        Solver.ControlloInterruzione()
    End Sub

    Public Event Label1_TextChanged_Event(ByVal sender As Object, ByVal text As String) ' Nomen Omen!
    Friend Overloads Sub RaiseLabel1TextChanged(ByVal text As String)
        ' The text is passed to handlers as given, and may be Nothing.
        RaiseEvent Label1_TextChanged_Event(Nothing, text)
        ' Controllo Interruzione Analisi Modale
        Solver.ControlloInterruzione()
    End Sub

End Class
