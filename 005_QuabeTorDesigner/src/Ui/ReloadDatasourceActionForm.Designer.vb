Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReloadDatasourceActionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ReloadDatasourceActionForm))
        Me.DatasourceLbl = New System.Windows.Forms.Label()
        Me.DatasourceFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.SuspendLayout()
        '
        'DatasourceLbl
        '
        Me.DatasourceLbl.AutoSize = True
        Me.DatasourceLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceLbl.Location = New System.Drawing.Point(22, 12)
        Me.DatasourceLbl.Name = "DatasourceLbl"
        Me.DatasourceLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceLbl.TabIndex = 10010
        Me.DatasourceLbl.Text = "Datasource"
        '
        'DatasourceFld
        '
        Me.DatasourceFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceFld.Location = New System.Drawing.Point(120, 12)
        Me.DatasourceFld.Name = "DatasourceFld"
        Me.DatasourceFld.Size = New System.Drawing.Size(341, 27)
        Me.DatasourceFld.TabIndex = 0
        '
        'ReloadDatasourceActionForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(473, 185)
        Me.Controls.Add(Me.DatasourceFld)
        Me.Controls.Add(Me.DatasourceLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ReloadDatasourceActionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ReloadDatasourceActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DatasourceLbl As Label
    Friend WithEvents DatasourceFld As DropDownField
End Class
End Namespace
