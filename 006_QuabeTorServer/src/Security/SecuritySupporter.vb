' Turns credentials into a User, returning Nothing rather than throwing when no user matches.
' Custom accounts are looked up by username and their stored password is compared with the
' supplied one. Windows accounts are resolved by account name alone.
Imports QuabeTor.Server.Persistency.Entities

Namespace Security
Friend Class SecuritySupporter

    ''' <summary>
    ''' A single instance shared by the whole process, so every caller sees and changes the same
    ''' collection.
    ''' </summary>
    Friend Shared ReadOnly Property Authorizations As New EffectiveAuthorizationCollection

    Friend Shared Function AuthenticateCustomCredentials(ByVal pUsername As String, ByVal pPassword As String) As User

        If String.IsNullOrEmpty(pUsername) Or String.IsNullOrEmpty(pPassword) Then Throw New Exception("Missing username or password")

        Dim vReturn As User = Nothing

        Dim vUser As User = User.GetByCustomUsername(pUsername)
        If vUser IsNot Nothing Then
            If PasswordsMatch(vUser.CustomPassword.PlainText, pPassword) Then
                vReturn = vUser
            End If
        End If

        Return vReturn
    End Function

    Private Shared Function PasswordsMatch(ByVal pExpected As String, ByVal pActual As String) As Boolean
        Dim vExpected As Byte() = System.Text.Encoding.UTF8.GetBytes(If(pExpected, String.Empty))
        Dim vActual As Byte() = System.Text.Encoding.UTF8.GetBytes(If(pActual, String.Empty))
        ' Seeding with the length XOR makes unequal lengths fail: "ab" against "abc" gives 2 Xor 3
        ' = 1, so the result stays nonzero even though the missing byte is padded with 0.
        Dim vDiff As Integer = vExpected.Length Xor vActual.Length
        ' Walks every byte of the longer input instead of stopping at the first mismatch.
        For i As Integer = 0 To Math.Max(vExpected.Length, vActual.Length) - 1
            Dim vA As Integer = If(i < vExpected.Length, CInt(vExpected(i)), 0)
            Dim vB As Integer = If(i < vActual.Length, CInt(vActual(i)), 0)
            vDiff = vDiff Or (vA Xor vB)
        Next
        Return vDiff = 0
    End Function

    Friend Shared Function AuthenticateWindowsAccount(ByVal pAccountName As String) As User
        Return User.GetByWindowsAccountName(pAccountName)
    End Function

End Class
End Namespace
