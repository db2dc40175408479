Imports QuabeTor.Server.Platform.Windows

Partial Class AccountForm

    ''' <summary>
    ''' Set inside the delegate given to RunWithMessagePump and read after it returns; empty means
    ''' every check passed.
    ''' </summary>
    Private Property ErrorOccured As String = String.Empty

    Friend Overrides Sub LoadSettings()
        ' DomainTextBox holds the service account name and UserNameTextBox its password.
        Me.DomainTextBox.Text = SetupState.AccountName
        Me.UserNameTextBox.Text = SetupState.AccountPassword
        ' Any other RootPath keeps the designer default, Express checked.
        Select Case SetupState.RootPath
            Case "dbOther"
                Me.SecondaryRadio.Enabled = False
                Me.SecondaryRadio.Checked = False
                Me.PrimaryRadio.Checked = True
            Case "dbDefault"
                Select Case SetupState.Elevation
                    Case AccountKind.MAD_Account
                        Me.SecondaryRadio.Checked = True
                    Case AccountKind.DB_Account
                        Me.PrimaryRadio.Checked = True
                End Select
        End Select
        ' PasswordTextBox holds the update account name and ConfirmTextBox its password.
        Me.PasswordTextBox.Text = SetupState.DomainName
        Me.ConfirmTextBox.Text = SetupState.DomainPassword
    End Sub

    Friend Overrides Sub SaveSettings()
        SetupForm.Instance.SetWaitCursor()
        RunWithMessagePump(Sub()
                               ' Reset on every save so an error from an earlier attempt does not
                               ' block this one.
                               ErrorOccured = String.Empty
                               Try
                                   SetupState.EnsureServiceAccount(Me.DomainTextBox.Text, Me.UserNameTextBox.Text)
                               Catch ex As Exception
                                   ErrorOccured = ex.Message
                                   ' Return here so only the service account error is shown and
                                   ' the second check is skipped.
                                   Return
                               End Try
                               Try
                                   If (SecondaryRadio.Checked = True) Then
                                       SetupState.CheckLocalCredentials(Me.PasswordTextBox.Text, Me.ConfirmTextBox.Text)
                                   End If
                                   If (PrimaryRadio.Checked = True) Then
                                       SetupState.RequireNonEmptyCredentials(Me.PasswordTextBox.Text, Me.ConfirmTextBox.Text)
                                   End If
                               Catch ex As Exception
                                   ErrorOccured = ex.Message
                               End Try
                           End Sub)
        SetupForm.Instance.SetHandCursor()
        ' On any error nothing is stored and the page does not complete, so the user can correct
        ' the values and save again.
        If (ErrorOccured <> String.Empty) Then
            MessageBox.Show(ErrorOccured, "Account Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        SetupState.AccountName = WindowsAccount.GetFullName(DomainTextBox.Text)
        SetupState.AccountPassword = UserNameTextBox.Text
        If (SecondaryRadio.Checked = True) Then
            SetupState.Elevation = AccountKind.MAD_Account
            ' Only express mode expands the update account through GetFullName; server mode stores
            ' it as typed.
            SetupState.DomainName = WindowsAccount.GetFullName(PasswordTextBox.Text)
        End If
        If (PrimaryRadio.Checked = True) Then
            SetupState.Elevation = AccountKind.DB_Account
            SetupState.DomainName = PasswordTextBox.Text
        End If
        SetupState.DomainPassword = ConfirmTextBox.Text

        RaiseCompleted(SetupForm.Instance.MenuTileFour)
    End Sub

    Friend Overrides Sub SkipSettings()
        RaiseCompleted(SetupForm.Instance.MenuTileFive)
    End Sub

    Friend Overrides Function CanNext() As Boolean
        Return True
    End Function

    Friend Overrides Function ShowsSaveButton() As Boolean
        Return True
    End Function

    Friend Overrides Function GetFormTitle() As String
        Return "Windows Account"
    End Function

    Private Sub Express_Click(sender As Object, e As EventArgs) Handles SecondaryRadio.CheckedChanged
        If (SecondaryRadio.Checked = True) Then
            StatusLabel.Text = "App User:"
        End If
    End Sub

    Private Sub Server_Click(sender As Object, e As EventArgs) Handles PrimaryRadio.CheckedChanged
        If (PrimaryRadio.Checked = True) Then
            StatusLabel.Text = "Windows User:"
        End If
    End Sub

End Class
