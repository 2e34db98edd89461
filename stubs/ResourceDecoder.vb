' Stand-in for the program's hidden string table, which is not among the sources. Nothing is
' decoded: GetString returns the id's decimal text, so each id stays distinct and can key a resource.
Friend Module ResourceDecoder
    Friend Function GetString(ByVal id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
