' Makes a user control act as a flat clickable tile: the caption lives in an inner label, colours
' follow the enabled state and mouse hover, and a click raises a parameterless event for the
' owner. Hover and click are wired to the label alone, not the panel.
Option Explicit On
Option Strict On

Partial Class HoverLabelPanel
    Inherits System.Windows.Forms.UserControl

    Friend Delegate Sub HoverClickHandler()

    '方块按钮
    Friend Event ActionTriggered As HoverClickHandler

    Public Property Caption() As String
        Get
            Return TitleLabel.Text
        End Get
        Set(value As String)
            TitleLabel.Text = value
        End Set
    End Property

    'Button部分
    Private Sub ButtonEnabledChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.EnabledChanged
        ' Disabled gives grey text on silver; enabled restores white text on the same dark teal
        ' that the mouse-leave handler sets.
        Dim mEnabled As Boolean = Enabled
        If mEnabled = True Then
            Me.ForeColor = Color.White
            Me.BackColor = Color.FromArgb(CInt(0), CInt(39), CInt(40))
        Else
            Me.ForeColor = Color.DarkGray
            Me.BackColor = Color.Silver
        End If
    End Sub

    Private Sub 主界面_Click(sender As Object, e As EventArgs) Handles TitleLabel.MouseEnter
        Me.BackColor = Color.FromArgb(CInt(0), CInt(93), CInt(94))
    End Sub

    Private Sub 矩形按钮_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles TitleLabel.MouseLeave
        Me.BackColor = Color.FromArgb(CInt(0), CInt(39), CInt(40))
    End Sub

    Private Sub 矩形按钮_Click(sender As Object, e As EventArgs) Handles TitleLabel.Click
        RaiseEvent ActionTriggered()
    End Sub


End Class
