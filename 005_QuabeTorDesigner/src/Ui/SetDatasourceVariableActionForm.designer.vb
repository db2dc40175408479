Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SetDatasourceVariableActionForm
    Inherits EntityForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetDatasourceVariableActionForm))
        Me.DatasourceVariableLbl = New System.Windows.Forms.Label()
        Me.ValueFld = New QuabeTor.Designer.Ui.ExpressionField()
        Me.ValueLbl = New System.Windows.Forms.Label()
        Me.DatasourceVariableFld = New QuabeTor.Designer.Ui.DatasourceVariableField()
        Me.SuspendLayout()
        '
        'DatasourceVariableLbl
        '
        Me.DatasourceVariableLbl.AutoSize = True
        Me.DatasourceVariableLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceVariableLbl.Location = New System.Drawing.Point(21, 26)
        Me.DatasourceVariableLbl.Name = "DatasourceVariableLbl"
        Me.DatasourceVariableLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceVariableLbl.TabIndex = 10007
        Me.DatasourceVariableLbl.Text = "Datasource"
        '
        'ValueFld
        '
        Me.ValueFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ValueFld.Location = New System.Drawing.Point(122, 87)
        Me.ValueFld.Name = "ValueFld"
        Me.ValueFld.Size = New System.Drawing.Size(341, 27)
        Me.ValueFld.TabIndex = 1
        Me.ValueFld.Value = Nothing
        '
        'ValueLbl
        '
        Me.ValueLbl.AutoSize = True
        Me.ValueLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValueLbl.Location = New System.Drawing.Point(21, 87)
        Me.ValueLbl.Name = "ValueLbl"
        Me.ValueLbl.Size = New System.Drawing.Size(105, 17)
        Me.ValueLbl.TabIndex = 10009
        Me.ValueLbl.Text = "Bookmark Name"
        '
        'DatasourceVariableFld
        '
        Me.DatasourceVariableFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceVariableFld.Location = New System.Drawing.Point(112, 26)
        Me.DatasourceVariableFld.Name = "DatasourceVariableFld"
        Me.DatasourceVariableFld.Size = New System.Drawing.Size(334, 25)
        Me.DatasourceVariableFld.TabIndex = 10010
        '
        'SetDatasourceVariableActionForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(965, 428)
        Me.Controls.Add(Me.DatasourceVariableFld)
        Me.Controls.Add(Me.ValueLbl)
        Me.Controls.Add(Me.ValueFld)
        Me.Controls.Add(Me.DatasourceVariableLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SetDatasourceVariableActionForm"
        Me.Text = "SetDatasourceVariableActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceVariableLbl, 0)
        Me.Controls.SetChildIndex(Me.ValueFld, 0)
        Me.Controls.SetChildIndex(Me.ValueLbl, 0)
        Me.Controls.SetChildIndex(Me.DatasourceVariableFld, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DatasourceVariableLbl As Label
    Friend WithEvents ValueFld As ExpressionField
    Friend WithEvents ValueLbl As Label
    Friend WithEvents DatasourceVariableFld As DatasourceVariableField
End Class
End Namespace
