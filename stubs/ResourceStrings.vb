' Stand-in for the application's hidden-string resource: it decodes nothing and returns the
' token "#" & N for string N, so a caller that compares with GetString(N) must pass that token.
Friend Module ResourceStrings
    Public Function GetString(ByVal id As Integer) As String
        Return "#" & id
    End Function
End Module
