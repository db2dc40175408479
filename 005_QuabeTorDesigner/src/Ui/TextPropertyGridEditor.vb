' Property-grid editor whose string value is a text box's text, centered in its field panel with a
' DPI-scaled font, committing on each edit.
Imports QuabeTor.Designer.Ui.DpiHelper

Namespace Ui
Partial Class TextPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

#Region "Properties"
    Public Property Value() As String
        Get
            Return Me.TextFld.Text
        End Get
        Set(ByVal value As String)
            ' Skips equal text so no TextChanged commit fires for it.
            If Me.TextFld.Text = value Then Return

            Me.TextFld.Text = value
        End Set
    End Property
#End Region

    Private appliedTextFldFont As Font


    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        With Me.TextFld
            Me.DpiContext.ApplyScaledFont(Me.TextFld, Me.appliedTextFldFont, New Font("Segoe UI", 9, FontStyle.Regular))
            ' The vertical gap doubles as the side inset: panel height 30 and box height 20 give
            ' Top 5, and Width is the panel width minus 10.
            .Top = Me.FieldContainerPnl.Height / 2 - Me.TextFld.Height / 2
            .Left = Me.FieldContainerPnl.Left + .Top
            .Width = Me.FieldContainerPnl.Width - 2 * .Top
        End With
    End Sub

    Private Sub TextFld_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextFld.TextChanged
        ' Commits on every keystroke.
        MyBase.RaiseValueCommitted()
    End Sub
End Class
End Namespace
