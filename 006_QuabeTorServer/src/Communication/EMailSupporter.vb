' Checks an address with one regular expression: word-character parts joined by limited
' punctuation, an @, and a dotted domain.
Imports System.Text.RegularExpressions

Namespace Communication
    Friend Class EMailSupporter
        Friend Shared Function IsValidEMailAddress(ByVal pEMailAddress As String) As Boolean
            Return Regex.IsMatch(pEMailAddress, "^\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*$")
        End Function
    End Class
End Namespace
