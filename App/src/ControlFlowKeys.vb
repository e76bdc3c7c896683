' Control-flow keys of the state machines in Triangulator.Contours. Each machine XORs the key with its
' own constant before Select Case; the key for an argument opens the first case of that machine
' (the one no transition reaches), or, for a key set inside a case, the next case in the only
' order that reads every value before it is overwritten. They hide no strings.

Friend Module Errors
    Public Function x(ByVal site As Integer) As Integer
        Select Case site
            Case 93 : Return 13
            Case 104 : Return -26
            Case 112 : Return -10
        End Select
    End Function
End Module

Friend Module Diagnostics2
    Public Function al(ByVal site As Integer) As Integer
        Select Case site
            Case 203 : Return 17
            Case 213 : Return 25
            Case 216 : Return 24
        End Select
    End Function
End Module

Partial Friend Module StateHelper
    Public Function c(ByVal site As Integer) As Integer
        Select Case site
            Case 129 : Return 12
            Case 135 : Return 1
        End Select
    End Function

    Public Function StateCode(ByVal site As Integer) As Integer
        If site = 171 Then Return -30
    End Function
End Module
