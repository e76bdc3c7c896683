' Relays solver progress to whatever user interface subscribes, by exposing one public event per
' displayed quantity and one Friend method per event that raises it. The events come in groups of
' three integer notifications (Min, Max, Val) for six indicators (TimeHistory, Iteration,
' ModalAnalysis2, Earthquake, ModalAnalysis, Stage), plus string notifications for several labels.
' Every raise method raises its event with a Nothing sender and then calls ControlloInterruzione.
' Because RaiseEvent is synchronous, each handler finishes on the calling thread before
' ControlloInterruzione runs. The class enforces no ordering between Min, Max and Val calls, so
' callers decide the sequence.
#Region "Imports"

Imports DaltaBex.Solver

#End Region

''' <summary>
''' Holds no state of its own here: it only routes values outward. The events are its only link to
''' subscribers, and the raise methods are its only link to callers in the same assembly.
''' </summary>
Public Class RSL_EventManager

#Region "Delegati RSL (Comunicazione con Interfaccia utente)"
    ''' <summary>
    ''' The delegate signatures are identical within each kind: (Object, Integer) for Min, Max and
    ''' Val, and (Object, String) for labels. One handler method with the matching signature can
    ''' therefore be attached with AddressOf to several of these events.
    ''' </summary>
    Public Delegate Sub ProTimeHistory_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProTimeHistory_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProTimeHistory_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    ''' <summary>
    ''' Label events carry a ready-made string. The raise methods pass it through unchanged,
    ''' including Nothing or an empty string, so any formatting must happen before the call.
    ''' </summary>
    Public Delegate Sub LblCycles_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub LblTimeValue_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub ProIteration_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProIteration_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProIteration_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub LblIterValue_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub LblErrorValue_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub ProModalAnalysis2_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProModalAnalysis2_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProModalAnalysis2_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub LblOKEigen_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub ProEarthquake_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProEarthquake_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProEarthquake_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub LblEarthquakeValue_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub ProModalAnalysis_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProModalAnalysis_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProModalAnalysis_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub LblOKEigen1_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
    Public Delegate Sub ProStage_MinChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProStage_MaxChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub ProStage_ValChanged_EventEventHandler(ByVal sender As Object, ByVal val As Integer)
    Public Delegate Sub LblStageNumber_TextChanged_EventEventHandler(ByVal sender As Object, ByVal text As String)
#End Region

#Region "Events RSL (Comunicazione con Interfaccia utente)"
    ''' <summary>
    ''' Subscribers attach with AddHandler or WithEvents. When an event has no subscribers,
    ''' RaiseEvent does nothing, so a raise method still reaches its ControlloInterruzione call even
    ''' if no interface is listening.
    ''' </summary>
    Public Event ProTimeHistory_MinChanged_Event As ProTimeHistory_MinChanged_EventEventHandler
    Public Event ProTimeHistory_MaxChanged_Event As ProTimeHistory_MaxChanged_EventEventHandler
    Public Event ProTimeHistory_ValChanged_Event As ProTimeHistory_ValChanged_EventEventHandler
    ''' <summary>
    ''' Listeners of the label events receive the text exactly as the caller built it. No numeric
    ''' conversion happens in this class.
    ''' </summary>
    Public Event LblCycles_TextChanged_Event As LblCycles_TextChanged_EventEventHandler
    Public Event LblTimeValue_TextChanged_Event As LblTimeValue_TextChanged_EventEventHandler
    Public Event ProIteration_MinChanged_Event As ProIteration_MinChanged_EventEventHandler
    Public Event ProIteration_MaxChanged_Event As ProIteration_MaxChanged_EventEventHandler
    Public Event ProIteration_ValChanged_Event As ProIteration_ValChanged_EventEventHandler
    Public Event LblIterValue_TextChanged_Event As LblIterValue_TextChanged_EventEventHandler
    Public Event LblErrorValue_TextChanged_Event As LblErrorValue_TextChanged_EventEventHandler
    Public Event ProModalAnalysis2_MinChanged_Event As ProModalAnalysis2_MinChanged_EventEventHandler
    Public Event ProModalAnalysis2_MaxChanged_Event As ProModalAnalysis2_MaxChanged_EventEventHandler
    Public Event ProModalAnalysis2_ValChanged_Event As ProModalAnalysis2_ValChanged_EventEventHandler
    Public Event LblOKEigen_TextChanged_Event As LblOKEigen_TextChanged_EventEventHandler
    Public Event ProEarthquake_MinChanged_Event As ProEarthquake_MinChanged_EventEventHandler
    Public Event ProEarthquake_MaxChanged_Event As ProEarthquake_MaxChanged_EventEventHandler
    Public Event ProEarthquake_ValChanged_Event As ProEarthquake_ValChanged_EventEventHandler
    Public Event LblEarthquakeValue_TextChanged_Event As LblEarthquakeValue_TextChanged_EventEventHandler
    Public Event ProModalAnalysis_MinChanged_Event As ProModalAnalysis_MinChanged_EventEventHandler
    Public Event ProModalAnalysis_MaxChanged_Event As ProModalAnalysis_MaxChanged_EventEventHandler
    Public Event ProModalAnalysis_ValChanged_Event As ProModalAnalysis_ValChanged_EventEventHandler
    Public Event LblOKEigen1_TextChanged_Event As LblOKEigen1_TextChanged_EventEventHandler
    Public Event ProStage_MinChanged_Event As ProStage_MinChanged_EventEventHandler
    Public Event ProStage_MaxChanged_Event As ProStage_MaxChanged_EventEventHandler
    Public Event ProStage_ValChanged_Event As ProStage_ValChanged_EventEventHandler
    Public Event LblStageNumber_TextChanged_Event As LblStageNumber_TextChanged_EventEventHandler
#End Region

    ''' <summary>
    ''' Raises, then calls ControlloInterruzione, so that call always follows handler execution. If
    ''' a handler throws, the exception leaves this method before ControlloInterruzione and before
    ''' any later handler on the same event runs.
    ''' </summary>
    Friend Sub RaiseProTimeHistoryMinChanged(ByVal val As Integer)
        ' The sender is always Nothing, so handlers cannot tell which instance raised the event
        ' and must rely on which event fired.
        RaiseEvent ProTimeHistory_MinChanged_Event(Nothing, val)
        ' Runs once per notification. Setting Min 0, Max 100 and Val 40 through the three
        ' TimeHistory methods therefore calls it three times, once after each handler batch.
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProTimeHistoryMaxChanged(ByVal val As Integer)
        RaiseEvent ProTimeHistory_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' The value is forwarded as given: nothing here clamps it between the last Min and Max values
    ''' sent, so a Val of 150 after a Max of 100 reaches handlers unchanged.
    ''' </summary>
    Friend Sub RaiseProTimeHistoryValChanged(ByVal val As Integer)
        RaiseEvent ProTimeHistory_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseLblCyclesTextChanged(ByVal text As String)
        RaiseEvent LblCycles_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseLblTimeValueTextChanged(ByVal text As String)
        RaiseEvent LblTimeValue_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Iteration group: same raise-then-ControlloInterruzione sequence as the TimeHistory group,
    ''' with its own separate events.
    ''' </summary>
    Friend Sub RaiseProIterationMinChanged(ByVal val As Integer)
        RaiseEvent ProIteration_MinChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProIterationMaxChanged(ByVal val As Integer)
        RaiseEvent ProIteration_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProIterationValChanged(ByVal val As Integer)
        RaiseEvent ProIteration_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseLblIterValueTextChanged(ByVal text As String)
        RaiseEvent LblIterValue_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Error label text follows the same path as the other label methods: raise with a Nothing
    ''' sender, then ControlloInterruzione.
    ''' </summary>
    Friend Sub RaiseLblErrorValueTextChanged(ByVal text As String)
        RaiseEvent LblErrorValue_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' ModalAnalysis2 events are separate from the ModalAnalysis events further down, so a handler
    ''' attached to one group is not notified by the other.
    ''' </summary>
    Friend Sub RaiseProModalAnalysis2MinChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis2_MinChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProModalAnalysis2MaxChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis2_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProModalAnalysis2ValChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis2_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Pairs by name with the ModalAnalysis2 group, but the code links them only through the
    ''' caller's choice of which methods to invoke.
    ''' </summary>
    Friend Sub RaiseLblOKEigenTextChanged(ByVal text As String)
        RaiseEvent LblOKEigen_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Earthquake group: Min, Max and Val each raise their own event. A caller updating all three
    ''' triggers three independent handler calls.
    ''' </summary>
    Friend Sub RaiseProEarthquakeMinChanged(ByVal val As Integer)
        RaiseEvent ProEarthquake_MinChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProEarthquakeMaxChanged(ByVal val As Integer)
        RaiseEvent ProEarthquake_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProEarthquakeValChanged(ByVal val As Integer)
        RaiseEvent ProEarthquake_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseLblEarthquakeValueTextChanged(ByVal text As String)
        RaiseEvent LblEarthquakeValue_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' ModalAnalysis group, distinct from ModalAnalysis2. Its label companion is the LblOKEigen1
    ''' event.
    ''' </summary>
    Friend Sub RaiseProModalAnalysisMinChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis_MinChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProModalAnalysisMaxChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProModalAnalysisValChanged(ByVal val As Integer)
        RaiseEvent ProModalAnalysis_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Raises the second OKEigen label event, which is independent of LblOKEigen_TextChanged_Event.
    ''' Subscribers must attach to each one separately.
    ''' </summary>
    Friend Sub RaiseLblOKEigen1TextChanged(ByVal text As String)
        RaiseEvent LblOKEigen1_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Stage group: the same pattern of one raise followed by one ControlloInterruzione call per
    ''' notification.
    ''' </summary>
    Friend Sub RaiseProStageMinChanged(ByVal val As Integer)
        RaiseEvent ProStage_MinChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProStageMaxChanged(ByVal val As Integer)
        RaiseEvent ProStage_MaxChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    Friend Sub RaiseProStageValChanged(ByVal val As Integer)
        RaiseEvent ProStage_ValChanged_Event(Nothing, val)
        ControlloInterruzione()
    End Sub

    ''' <summary>
    ''' Last raise method. Like every other one, it is Friend, so only code in the same assembly can
    ''' trigger it, while any caller can subscribe to the public event.
    ''' </summary>
    Friend Sub RaiseLblStageNumberTextChanged(ByVal text As String)
        RaiseEvent LblStageNumber_TextChanged_Event(Nothing, text)
        ControlloInterruzione()
    End Sub


End Class
