' Stand-in for the application's hidden-string helper StateHelper.GetString(N) (App): it
' decodes nothing and returns the token "#" & N for string N, like ResourceStrings.GetString.
Partial Friend Module StateHelper
    Public Function GetString(ByVal id As Integer) As String
        Return "#" & id
    End Function
End Module
