Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RemoveDatasourceFieldFilterRestrictionsActionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RemoveDatasourceFieldFilterRestrictionsActionForm))
        Me.DatasourceFieldFld = New QuabeTor.Designer.Ui.DatasourceFieldField
        Me.DatasourceFieldLbl = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'DatasourceFieldFld
        '
        Me.DatasourceFieldFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceFieldFld.Location = New System.Drawing.Point(223, 27)
        Me.DatasourceFieldFld.Name = "DatasourceFieldFld"
        Me.DatasourceFieldFld.Size = New System.Drawing.Size(552, 28)
        Me.DatasourceFieldFld.TabIndex = 0
        '
        'DatasourceFieldLbl
        '
        Me.DatasourceFieldLbl.AutoSize = True
        Me.DatasourceFieldLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceFieldLbl.Location = New System.Drawing.Point(23, 27)
        Me.DatasourceFieldLbl.Name = "DatasourceFieldLbl"
        Me.DatasourceFieldLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceFieldLbl.TabIndex = 10008
        Me.DatasourceFieldLbl.Text = "Datasource"
        '
        'RemoveDatasourceFieldFilterRestrictionsActionForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.DatasourceFieldLbl)
        Me.Controls.Add(Me.DatasourceFieldFld)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "RemoveDatasourceFieldFilterRestrictionsActionForm"
        Me.Text = "RemoveDatasourceFieldFilterRestrictionsActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceFieldFld, 0)
        Me.Controls.SetChildIndex(Me.DatasourceFieldLbl, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DatasourceFieldFld As QuabeTor.Designer.Ui.DatasourceFieldField
    Friend WithEvents DatasourceFieldLbl As System.Windows.Forms.Label
End Class
End Namespace
