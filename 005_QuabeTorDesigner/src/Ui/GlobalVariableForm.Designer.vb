Namespace Ui
Partial Class GlobalVariableForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GlobalVariableForm))
        Me.NameFld = New QuabeTor.Designer.Ui.TextField()
        Me.NameLbl = New System.Windows.Forms.Label()
        Me.ValueFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.ValueLbl = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'NameFld
        '
        Me.NameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.NameFld.Location = New System.Drawing.Point(208, 34)
        Me.NameFld.Name = "NameFld"
        Me.NameFld.Size = New System.Drawing.Size(561, 27)
        Me.NameFld.TabIndex = 0
        Me.NameFld.Value = ""
        '
        'NameLbl
        '
        Me.NameLbl.AutoSize = True
        Me.NameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NameLbl.Location = New System.Drawing.Point(22, 44)
        Me.NameLbl.Name = "NameLbl"
        Me.NameLbl.Size = New System.Drawing.Size(74, 17)
        Me.NameLbl.TabIndex = 10008
        Me.NameLbl.Text = "Datasource"
        '
        'ValueFld
        '
        Me.ValueFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ValueFld.Location = New System.Drawing.Point(208, 67)
        Me.ValueFld.Name = "ValueFld"
        Me.ValueFld.Size = New System.Drawing.Size(561, 27)
        Me.ValueFld.TabIndex = 10009
        Me.ValueFld.Value = Nothing
        '
        'ValueLbl
        '
        Me.ValueLbl.AutoSize = True
        Me.ValueLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueLbl.Location = New System.Drawing.Point(22, 77)
        Me.ValueLbl.Name = "ValueLbl"
        Me.ValueLbl.Size = New System.Drawing.Size(74, 17)
        Me.ValueLbl.TabIndex = 10010
        Me.ValueLbl.Text = "Datasource"
        '
        'GlobalVariableForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1129, 688)
        Me.Controls.Add(Me.ValueLbl)
        Me.Controls.Add(Me.ValueFld)
        Me.Controls.Add(Me.NameLbl)
        Me.Controls.Add(Me.NameFld)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "GlobalVariableForm"
        Me.Text = "GlobalModuleForm"
        Me.Controls.SetChildIndex(Me.NameFld, 0)
        Me.Controls.SetChildIndex(Me.NameLbl, 0)
        Me.Controls.SetChildIndex(Me.ValueFld, 0)
        Me.Controls.SetChildIndex(Me.ValueLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NameFld As TextField
    Friend WithEvents NameLbl As Label
    Friend WithEvents ValueFld As ExpressionField
    Friend WithEvents ValueLbl As Label
End Class
End Namespace
