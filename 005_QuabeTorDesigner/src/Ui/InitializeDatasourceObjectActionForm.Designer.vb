Namespace Ui

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InitializeDatasourceObjectActionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InitializeDatasourceObjectActionForm))
        Me.DatasourceObjectLbl = New System.Windows.Forms.Label()
        Me.DatasourceObjectFld = New QuabeTor.Designer.Ui.DatasourceObjectField()
        Me.SuspendLayout()
        '
        'DatasourceObjectLbl
        '
        Me.DatasourceObjectLbl.AutoSize = True
        Me.DatasourceObjectLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceObjectLbl.Location = New System.Drawing.Point(21, 26)
        Me.DatasourceObjectLbl.Name = "DatasourceObjectLbl"
        Me.DatasourceObjectLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceObjectLbl.TabIndex = 10007
        Me.DatasourceObjectLbl.Text = "Datasource"
        '
        'DatasourceObjectFld
        '
        Me.DatasourceObjectFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceObjectFld.Location = New System.Drawing.Point(150, 26)
        Me.DatasourceObjectFld.Name = "DatasourceObjectFld"
        Me.DatasourceObjectFld.Size = New System.Drawing.Size(341, 27)
        Me.DatasourceObjectFld.TabIndex = 10010
        '
        'InitializeDatasourceObjectActionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.DatasourceObjectFld)
        Me.Controls.Add(Me.DatasourceObjectLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "InitializeDatasourceObjectActionForm"
        Me.Text = "InitializeDatasourceObjectActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceObjectLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceObjectFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DatasourceObjectLbl As System.Windows.Forms.Label
    Friend WithEvents DatasourceObjectFld As QuabeTor.Designer.Ui.DatasourceObjectField
End Class

End Namespace
