' Shows a DPI-scaled splash window and drives start-up of the main form. Layout happens in OnLoad.
' The first visibility change then makes the form visible, lets it paint and starts the dot
' animation timer. It then runs MainForm construction and Initialize synchronously before closing
' the splash.
Namespace Ui
Partial Friend Class SplashForm
    Inherits BaseForm

    Private Property HasInitialized As Boolean = False

    Protected Overrides Sub OnLoad(e As EventArgs)
        Me.Width = Me.DpiContext.Scale(440)
        Me.Height = Me.DpiContext.Scale(240)
        Me.CenterToScreen()
        Me.BackColor = Ui.UiSupporter.ThemeSplashFormBackgroundColor

        With Me.LogoPbx
            .Image = Ui.UiSupporter.ThemeImage
            .Width = Me.DpiContext.Scale(40)
            .Height = Me.DpiContext.Scale(40)
            .Top = Me.DpiContext.Scale(30)
            ' Centers horizontally using the scaled width set just above; the labels below reuse
            ' the same centering formula.
            .Left = Me.ClientRectangle.Width / 2 - .Width / 2
        End With

        With Me.ProductLbl
            .UseMnemonic = False
            .Text = Ui.UiSupporter.Theme.Settings("Theme.General.ProductName")
            .Top = Me.LogoPbx.Bottom + Me.DpiContext.Scale(5)
            .Left = Me.ClientRectangle.Width / 2 - .Width / 2
            .ForeColor = Ui.UiSupporter.ThemeSplashFormTextColor
        End With

        With Me.TitleLbl
            .Top = Me.ProductLbl.Bottom + Me.DpiContext.Scale(10)
            .Left = Me.ClientRectangle.Width / 2 - .Width / 2
            .ForeColor = Ui.UiSupporter.ThemeSplashFormTextColor
        End With

        With Me.PreloaderLbl
            .Left = Me.DpiContext.Scale(15)
            ' Anchors the label 15 scaled pixels above the bottom edge of the client area.
            .Top = Me.ClientRectangle.Bottom - .Height - Me.DpiContext.Scale(15)
            .Text = Runtime.RuntimeContext.Localize("[@Designer.Phrase.General.Loading@]")
            .ForeColor = Ui.UiSupporter.ThemeSplashFormTextColor
        End With
    End Sub

    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        ' The flag makes initialization run once, since setting Visible and closing the form can
        ' raise this event again.
        If Not Me.HasInitialized Then
            Me.HasInitialized = True
            Me.Visible = True

            ' Processes pending messages so the splash is painted before the blocking
            ' initialization starts.
            Application.DoEvents()

            Me.PreloaderTmr.Enabled = True
            Me.PerformInitialization()
        End If
    End Sub

    Private Sub PerformInitialization()
        Dim lMainForm As New MainForm()

        lMainForm.Initialize()

        Me.Close()
    End Sub

    Private Sub PreloaderTmr_Tick(sender As Object, e As EventArgs) Handles PreloaderTmr.Tick
        Dim lLoadingText As String = String.Empty
        Dim lNumberOfFullstops As Integer = 0

        lLoadingText = Runtime.RuntimeContext.Localize("[@Designer.Phrase.General.Loading@]")

        If Me.PreloaderLbl.Text = String.Empty Then
            Me.PreloaderLbl.Text = lLoadingText
        Else
            ' The dot count is recovered from the label length beyond the base text, then advanced
            ' and wrapped: two dots become three, and three become zero.
            lNumberOfFullstops = Me.PreloaderLbl.Text.Length - lLoadingText.Length

            lNumberOfFullstops += 1 ' add xtra fullstop
            If lNumberOfFullstops > 3 Then
                lNumberOfFullstops = 0
            End If

            Me.PreloaderLbl.Text = lLoadingText & (New String("."c, lNumberOfFullstops))
        End If
    End Sub

End Class
End Namespace
