Imports System.ComponentModel


Namespace Ui
	<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
	Partial Class ButtonPropertyGridEditor
		Inherits QuabeTor.Designer.Ui.PropertyGridEditor

		'Component overrides dispose to clean up the component list.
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

		'Required by the Component Designer
		Private components As System.ComponentModel.IContainer

		'NOTE: The following procedure is required by the Component Designer
		'It can be modified using the Component Designer.  
		'Do not modify it using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> _
		Private Sub InitializeComponent()
			Me.ButtonBtn = New System.Windows.Forms.Button()
			Me.BackgroundPnl = New System.Windows.Forms.Panel()
			Me.BackgroundPnl.SuspendLayout()
			Me.SuspendLayout()
			'
			'ButtonBtn
			'
			Me.ButtonBtn.FlatAppearance.BorderColor = System.Drawing.Color.Gainsboro
			Me.ButtonBtn.FlatAppearance.BorderSize = 0
			Me.ButtonBtn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
			Me.ButtonBtn.Image = My.Resources.Resources.Image_Edit_016
			Me.ButtonBtn.Location = New System.Drawing.Point(180, 0)
			Me.ButtonBtn.Name = "ButtonBtn"
			Me.ButtonBtn.Size = New System.Drawing.Size(24, 24)
			Me.ButtonBtn.TabIndex = 3
			Me.ButtonBtn.UseVisualStyleBackColor = True
			'
			'BackgroundPnl
			'
			Me.BackgroundPnl.BackColor = System.Drawing.SystemColors.Control
			Me.BackgroundPnl.Controls.Add(Me.ButtonBtn)
			Me.BackgroundPnl.Location = New System.Drawing.Point(115, 0)
			Me.BackgroundPnl.Name = "BackgroundPnl"
			Me.BackgroundPnl.Size = New System.Drawing.Size(300, 21)
			Me.BackgroundPnl.TabIndex = 4
			'
			'ButtonPropertyGridEditor
			'
			Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
			Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
			Me.Controls.Add(Me.BackgroundPnl)
			Me.Name = "ButtonPropertyGridEditor"
			Me.Size = New System.Drawing.Size(502, 24)
			Me.BackgroundPnl.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub
		Friend WithEvents ButtonBtn As System.Windows.Forms.Button
		Friend WithEvents BackgroundPnl As System.Windows.Forms.Panel
	End Class
End Namespace
