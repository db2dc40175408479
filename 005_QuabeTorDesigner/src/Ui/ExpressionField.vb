' Shows an expression's code in a text field, with a browse label that opens ExpressionEditorForm
' for the configured ExpressionType and writes the result back only when the dialog ends with OK.
' Value maps empty text and Nothing to each other. PerformLayouting places the field and label
' using DPI-scaled sizes.
Imports QuabeTor.Interop

Namespace Ui
Friend Class ExpressionField
	Inherits BaseControl

#Region "Control Properties"
	Public Property Value As ExpressionStructure
		Get
			' An empty field reads as no expression at all, not as an expression with empty code.
			If (
			 Me.ValueFld.Text = String.Empty
			) Then
				Return Nothing
			End If
			Return New ExpressionStructure(
			 Me.ValueFld.Text
			)
		End Get
		Set(value As ExpressionStructure)
			Me.ValueFld.Text = If(
			 value Is Nothing,
			 String.Empty,
			 value.Code
			)
		End Set
	End Property

	<ComponentModel.Browsable(True)>
	Public Property ExpressionType As Data.ExpressionType = Data.ExpressionType.DefaultDynamic

#End Region

#Region "Control Events"
	Private Sub EditLbl_EnabledChanged(sender As Object, e As EventArgs) Handles EditLbl.EnabledChanged
		' Runs when the label's Enabled changes but tests this control's Enabled, painting the
		' panel white or the system control colour.
		If (Me.Enabled = True) Then
			Me.BackgroundPnl.BackColor = Drawing.Color.White
		Else
			Me.BackgroundPnl.BackColor = Drawing.Color.FromKnownColor(
			 Drawing.KnownColor.Control
			)
		End If
	End Sub

	Private Sub EditLbl_MouseEnter(sender As Object, e As EventArgs) Handles EditLbl.MouseEnter
		Me.EditLbl.BackColor = New System.Windows.Forms.ProfessionalColorTable().ButtonCheckedHighlight
	End Sub

	Private Sub EditLbl_MouseLeave(sender As Object, e As EventArgs) Handles EditLbl.MouseLeave
		Me.EditLbl.BackColor = Drawing.Color.FromKnownColor(
		 Drawing.KnownColor.Control
		)
	End Sub

	Private Sub EditLbl_Click(sender As Object, e As EventArgs) Handles EditLbl.Click
		' The current value is handed in before the dialog shows, and the form is disposed on both
		' the cancel and the OK path.
		Dim otherForm As ExpressionEditorForm = New ExpressionEditorForm(
		  Me.ExpressionType
		 )
		otherForm.Expression = Me.Value
		If (
		 otherForm.ShowDialog() <> System.Windows.Forms.DialogResult.OK
		) Then
			otherForm.Dispose()
			Return
		End If
		Me.Value = otherForm.Expression
		otherForm.Dispose()
		otherForm = Nothing
	End Sub

#End Region

#Region "Layout Methods"
	Friend Sub PerformLayouting()
		' RSC: backgroundColorPnl
		With Me.BackgroundPnl
			.Left = Me.DpiContext.Scale(1)
			.Top = Me.DpiContext.Scale(1)
			.Width = Me.ClientRectangle.Width - 2 * .Left
			.Height = Me.ClientRectangle.Height - 2 * .Top
		End With

		' RSC: editButton
		With Me.EditLbl
			.Image = Me.DpiContext.Scale(My.Resources.Image_Browse_CCC)
			' At 144 DPI the factor is 1.5, so the label is 24 pixels wide and Scale(1) floors to
			' 1.
			.Width = Me.DpiContext.Scale(16)
			.Height = Me.BackgroundPnl.Height - 2
			.Left = Me.BackgroundPnl.Width - .Width - 1
			.Top = 1
		End With

		' RSC: valueLbl
		With Me.ValueFld
			.Font = Me.DpiContext.Scale(
			 New Drawing.Font(
			  "Courier New",
			  10,
			  Drawing.FontStyle.Regular
			 )
			)
			.Left = Me.DpiContext.Scale(5)
			.Top = New Decimal(Me.BackgroundPnl.Height) / 2 - New Decimal(.Height) / 2
			' Leaves the same gap before the label as the left margin.
			.Width = Me.EditLbl.Left - 2 * .Left
		End With
	End Sub
#End Region

End Class
End Namespace
