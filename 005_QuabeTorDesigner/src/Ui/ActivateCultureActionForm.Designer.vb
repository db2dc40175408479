Namespace Ui
Partial Class ActivateCultureActionForm
    Inherits EntityForm

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ActivateCultureActionForm))
		Me.CultureNameFld = New QuabeTor.Designer.Ui.ExpressionField()
		Me.CultureNameLbl = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'CultureNameFld
		'
		Me.CultureNameFld.BackColor = System.Drawing.Color.Gainsboro
		Me.CultureNameFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
		Me.CultureNameFld.Location = New System.Drawing.Point(122, 54)
		Me.CultureNameFld.Name = "CultureNameFld"
		Me.CultureNameFld.Size = New System.Drawing.Size(341, 27)
		Me.CultureNameFld.TabIndex = 1
		Me.CultureNameFld.Value = Nothing
		'
		'CultureNameLbl
		'
		Me.CultureNameLbl.AutoSize = True
		Me.CultureNameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CultureNameLbl.Location = New System.Drawing.Point(21, 54)
		Me.CultureNameLbl.Name = "CultureNameLbl"
		Me.CultureNameLbl.Size = New System.Drawing.Size(88, 17)
		Me.CultureNameLbl.TabIndex = 10009
		Me.CultureNameLbl.Text = "Culture Name"
		'
		'ActivateCultureActionForm
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(965, 428)
		Me.Controls.Add(Me.CultureNameLbl)
		Me.Controls.Add(Me.CultureNameFld)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Name = "ActivateCultureActionForm"
		Me.Text = "ActivateDatasourceBookmarkActionForm"
		Me.Controls.SetChildIndex(Me.CultureNameFld, 0)
		Me.Controls.SetChildIndex(Me.CultureNameLbl, 0)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Friend WithEvents CultureNameFld As ExpressionField
	Friend WithEvents CultureNameLbl As System.Windows.Forms.Label
End Class
End Namespace
