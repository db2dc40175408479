''' <summary>
''' Shows a message chosen by the setup mode, runs the setup program while pumping messages, then
''' reports completion to one of two menu tiles depending on whether the run left an exception; it
''' also blocks going back and hides the save button.
''' </summary>
Friend Class SplashForm

    Public Sub New()
        InitializeComponent()
    End Sub

    Friend Overrides Sub LoadSettings()
        ' A mode other than these three leaves the label text as it was.
        Select Case SetupState.Mode

            Case InstallMode.Install
                Me.MessageLabel.Text = ResourceStrings.GetEntry(26553)

            Case InstallMode.Update
                Me.MessageLabel.Text = ResourceStrings.GetEntry(26586)

            Case InstallMode.Uninstall
                Me.MessageLabel.Text = ResourceStrings.GetEntry(26593)

        End Select

        SetupForm.Instance.SetWaitCursor()
        ' The wait cursor is set before this call and the hand cursor is restored after it
        ' returns, so the cursor reflects the run.
        Me.RunWithMessagePump(AddressOf SetupProgram.Run)
        SetupForm.Instance.SetHandCursor()

        ' A null LastException after the run counts as success.
        If SetupProgram.LastException Is Nothing Then
            Me.RaiseCompleted(SetupForm.Instance.MenuTileTwo)
        Else
            Me.RaiseCompleted(SetupForm.Instance.MenuTileThree)
        End If

    End Sub

    Friend Overrides Sub SaveSettings()
        ' Update and uninstall modes raise nothing on save.
        If SetupState.Mode = InstallMode.Install Then
            Me.RaiseCompleted(SetupForm.Instance.MenuTileFive)
        End If
    End Sub
    Friend Overrides Function MustCheckSetupProperties() As Boolean
        Return False
    End Function
    Friend Overrides Function CanGoBack() As Boolean
        Return False
    End Function
    Friend Overrides Function ShowsSaveButton() As Boolean
        Return False
    End Function

    Friend Overrides Function GetFormTitle() As String
        Return ResourceStrings.GetEntry(26372)
    End Function
End Class
