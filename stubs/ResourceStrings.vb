' Stand-in for the program's table of hidden strings, which the first commit does not hold.
' It holds no text and decodes nothing: each id answers the token S followed by its digits,
' which keeps the strings distinct, is a valid XML name and holds no format braces.
Friend Module ResourceStrings
    Friend Function GetString(ByVal id As Integer) As String
        Return "S" & id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
