Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionField
	Inherits BaseControl

	'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Wird vom Windows Form-Designer benötigt.
	Private components As System.ComponentModel.IContainer

	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.BackgroundPnl = New System.Windows.Forms.Panel()
		Me.EditLbl = New System.Windows.Forms.Label()
		Me.ValueFld = New System.Windows.Forms.TextBox()
		Me.BackgroundPnl.SuspendLayout()
		Me.SuspendLayout()
		'
		'BackgroundPnl
		'
		Me.BackgroundPnl.BackColor = System.Drawing.Color.White
		Me.BackgroundPnl.Controls.Add(Me.EditLbl)
		Me.BackgroundPnl.Controls.Add(Me.ValueFld)
		Me.BackgroundPnl.Location = New System.Drawing.Point(1, 1)
		Me.BackgroundPnl.Name = "BackgroundPnl"
		Me.BackgroundPnl.Size = New System.Drawing.Size(200, 25)
		Me.BackgroundPnl.TabIndex = 1
		'
		'EditLbl
		'
		Me.EditLbl.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
		Me.EditLbl.Image = Global.QuabeTor.Designer.My.Resources.Resources.Image_Browse_CCC
		Me.EditLbl.Location = New System.Drawing.Point(87, 1)
		Me.EditLbl.Name = "EditLbl"
		Me.EditLbl.Size = New System.Drawing.Size(27, 23)
		Me.EditLbl.TabIndex = 3
		'
		'ValueFld
		'
		Me.ValueFld.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.ValueFld.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ValueFld.Location = New System.Drawing.Point(42, 2)
		Me.ValueFld.Name = "ValueFld"
		Me.ValueFld.Size = New System.Drawing.Size(100, 15)
		Me.ValueFld.TabIndex = 2
		'
		'ExpressionField
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.BackColor = System.Drawing.Color.Gainsboro
		Me.Controls.Add(Me.BackgroundPnl)
		Me.Name = "ExpressionField"
		Me.Size = New System.Drawing.Size(332, 27)
		Me.BackgroundPnl.ResumeLayout(False)
		Me.BackgroundPnl.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel
	Friend WithEvents ValueFld As System.Windows.Forms.TextBox
	Friend WithEvents EditLbl As System.Windows.Forms.Label

End Class
End Namespace
