' A bordered single-line text input. A background panel, inset one scaled pixel inside the
' control, shows as a border around it, and the inner text box is centered vertically within that
' panel. Text changes and the Enter key are raised again as this control's own events. The panel
' background turns grey while the control is disabled.
Namespace Ui
Friend Class TextField
    Inherits BaseControl

    Friend Event ValueChanged()
    Friend Event EnterPressed()

#Region "Properties"

    Property Value() As String
        Get
            Return ValueFld.Text
        End Get
        Set(ByVal newValue As String)
            ValueFld.Text = newValue
        End Set
    End Property

#End Region


#Region "Functionality"

    Friend Sub PerformLayouting()
        With BackgroundPnl
            .Left = DpiContext.Scale(1I)
            .Top = DpiContext.Scale(1I)
            .Width = ClientRectangle.Width - (2 * .Left)
            .Height = ClientRectangle.Height - (2 * .Top)
        End With

        With ValueFld
            ' A new scaled font is created every time layout runs.
            .Font = DpiContext.Scale(New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Regular))
            .Left = DpiContext.Scale(5I)
            ' Centering example: a panel height of 25 and a text box height of 21 give CInt(12.5 -
            ' 10.5) = 2.
            .Top = CInt((BackgroundPnl.Height / 2D) - (.Height / 2D))
            .Width = BackgroundPnl.Width - (2 * .Left)
        End With
    End Sub

#End Region

#Region "Events"

    Private Sub ValueFld_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ValueFld.TextChanged
        RaiseEvent ValueChanged()
    End Sub

    Private Sub ValueFld_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ValueFld.KeyDown

        ' KeyData includes modifier keys, so Shift+Enter or Ctrl+Enter does not raise
        ' EnterPressed.
        If e.KeyData = Keys.Enter Then
            RaiseEvent EnterPressed()
        End If
    End Sub

    Private Sub TextField_EnabledChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.EnabledChanged
        ' Only the background panel's color changes; the text box keeps its own colors.
        BackgroundPnl.BackColor = If(Enabled, Color.White, Color.FromKnownColor(KnownColor.Control))
    End Sub
#End Region

End Class
End Namespace
