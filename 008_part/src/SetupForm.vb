''' <summary>
''' The wizard's window: a menu of tiles on the left, the current page on the right and the
''' buttons below. Each tile stands for one page; the tile of the current page is lit.
''' </summary>
Friend Class SetupForm
    Inherits Form

    Friend Shared Property Instance As SetupForm

    ''' <summary>The Windows account page.</summary>
    Friend ReadOnly MenuTileOne As New HoverLabelPanel With {.Caption = "Account"}
    ''' <summary>The result page after a successful run.</summary>
    Friend ReadOnly MenuTileTwo As New HoverLabelPanel With {.Caption = "Done"}
    ''' <summary>The result page after a failure.</summary>
    Friend ReadOnly MenuTileThree As New HoverLabelPanel With {.Caption = "Error"}
    ''' <summary>The licence key page.</summary>
    Friend ReadOnly MenuTileFour As New HoverLabelPanel With {.Caption = "Key"}
    ''' <summary>The licence key page when the account page is skipped; it shows as MenuTileFour.</summary>
    Friend ReadOnly MenuTileFive As New HoverLabelPanel With {.Caption = "Key"}
    ''' <summary>The page that runs the setup.</summary>
    Friend ReadOnly MenuTileSix As New HoverLabelPanel With {.Caption = "Install"}

    Private ReadOnly MenuPanel As New FlowLayoutPanel With {.Dock = DockStyle.Left, .Width = 130, .FlowDirection = FlowDirection.TopDown, .BackColor = Color.FromArgb(0, 39, 40)}
    Private ReadOnly TitleLabel As New Label With {.Dock = DockStyle.Top, .Height = 40, .Font = New Font("Microsoft Sans Serif", 12.0!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly PagePanel As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly ButtonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
    Private ReadOnly SaveButton As New Button With {.Text = "Save", .Width = 90}
    Private ReadOnly NextButton As New Button With {.Text = "Next", .Width = 90}
    Private ReadOnly BackButton As New Button With {.Text = "Back", .Width = 90}

    Private Property CurrentPage As BaseForm = Nothing

    Public Sub New()
        Instance = Me
        Me.Text = "Setup " & AppInfo.VersionString
        Me.Size = New Size(880, 680)
        Me.StartPosition = FormStartPosition.CenterScreen
        For Each tile In Tiles()
            tile.Size = New Size(120, 60)
            tile.Enabled = False
            MenuPanel.Controls.Add(tile)
        Next
        ButtonPanel.Controls.AddRange({SaveButton, NextButton, BackButton})
        Me.Controls.Add(PagePanel)
        Me.Controls.Add(TitleLabel)
        Me.Controls.Add(ButtonPanel)
        Me.Controls.Add(MenuPanel)
        AddHandler SaveButton.Click, AddressOf SaveButton_Click
        AddHandler NextButton.Click, Sub() CurrentPage.SkipSettings()
        AddHandler BackButton.Click, Sub() CurrentPage.GoBack()
    End Sub

    Private Function Tiles() As HoverLabelPanel()
        Return {MenuTileOne, MenuTileFour, MenuTileSix, MenuTileTwo, MenuTileThree}
    End Function

    Friend Sub SetWaitCursor()
        Me.UseWaitCursor = True
        Me.Cursor = Cursors.WaitCursor
    End Sub

    Friend Sub SetHandCursor()
        Me.UseWaitCursor = False
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' A registered installation is upgraded; otherwise a new one starts with the account page.
    ''' </summary>
    Private Sub SetupForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            AppInfo.Initialize()
            If RegistryState.Load().IsRegistered Then
                SetupState.UseUpgradePath()
                ShowPage(MenuTileSix)
            Else
                SetupState.SetModeDefault()
                ShowPage(MenuTileOne)
            End If
        Catch ex As Exception
            SetupProgram.LastException = ex
            ShowPage(MenuTileThree)
        End Try
    End Sub

    Private Function CreatePage(tile As HoverLabelPanel) As BaseForm
        If tile Is MenuTileOne Then Return New AccountForm
        If tile Is MenuTileFour Then Return New TextInputForm
        If tile Is MenuTileSix Then Return New SplashForm
        Return New MainForm
    End Function

    ''' <summary>
    ''' A page that cannot be built is reported on the error page.
    ''' </summary>
    Private Sub ShowPage(tile As HoverLabelPanel)
        Dim page As BaseForm = Nothing
        If tile Is MenuTileFive Then tile = MenuTileFour
        Try
            page = CreatePage(tile)
        Catch ex As Exception
            SetupProgram.LastException = ex
            tile = MenuTileThree
            page = New MainForm
        End Try
        If CurrentPage IsNot Nothing Then
            PagePanel.Controls.Remove(CurrentPage)
            CurrentPage.Dispose()
        End If
        CurrentPage = page
        AddHandler page.Completed, Sub(nextTile) Me.BeginInvoke(New Action(Sub() ShowPage(nextTile)))
        page.Dock = DockStyle.Fill
        PagePanel.Controls.Add(page)
        For Each t In Tiles()
            t.Enabled = t Is tile
        Next
        TitleLabel.Text = page.GetFormTitle()
        BackButton.Visible = page.ShowsBackButton()
        BackButton.Enabled = page.CanGoBack() AndAlso page.btnBackAllowed()
        NextButton.Visible = page.CanNext()
        NextButton.Enabled = page.btnNextAllowed()
        SaveButton.Visible = page.ShowsSaveButton()
        page.LoadSettings()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As EventArgs)
        If CurrentPage.MustCheckSetupProperties() AndAlso Not FileHelper.IsValidPath(SetupState.FilePath) Then
            MessageBox.Show("The installation folder '" & SetupState.FilePath & "' is not valid.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        CurrentPage.SaveSettings()
    End Sub
End Class
