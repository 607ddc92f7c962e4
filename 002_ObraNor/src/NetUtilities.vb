''' <summary>
''' Tells whether a trimmed string looks like an email address: a local part, one or more dotted
''' domain labels, and a final label of 2–4 characters.
''' </summary>
Public Class NetUtilities
    Inherits Object


    Public Shared Function TestEmail(ByVal address As String) As Boolean
        Dim m As System.Text.RegularExpressions.Match
        Dim r As System.Text.RegularExpressions.Regex

        address = Trim(address)
        If address = "" Then Return False

        r = New System.Text.RegularExpressions.Regex("^[\w-\.]+@([\w-]+\.)+[\w-]{2,4}$")
        m = r.Match(address)
        Return m.Success
    End Function

End Class
