Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FilterDatasourceFieldActionForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FilterDatasourceFieldActionForm))
        Me.DatasourceFieldFld = New QuabeTor.Designer.Ui.DatasourceFieldField()
        Me.ValuesGrp_ValuesFld = New QuabeTor.Designer.Ui.ExpressionsField()
        Me.DatasourceFieldLbl = New System.Windows.Forms.Label()
        Me.SettingsGrp = New System.Windows.Forms.GroupBox()
        Me.SettingsGrp_IsOptionalFld = New System.Windows.Forms.CheckBox()
        Me.SettingsGrp_PerformMatchFilterFld = New System.Windows.Forms.CheckBox()
        Me.SettingsGrp_InvertFilterFld = New System.Windows.Forms.CheckBox()
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld = New System.Windows.Forms.CheckBox()
        Me.ValuesGrp = New System.Windows.Forms.GroupBox()
        Me.SettingsGrp.SuspendLayout()
        Me.ValuesGrp.SuspendLayout()
        Me.SuspendLayout()
        '
        'DatasourceFieldFld
        '
        Me.DatasourceFieldFld.BackColor = System.Drawing.Color.Gainsboro
        Me.DatasourceFieldFld.Location = New System.Drawing.Point(205, 24)
        Me.DatasourceFieldFld.Name = "DatasourceFieldFld"
        Me.DatasourceFieldFld.Size = New System.Drawing.Size(573, 33)
        Me.DatasourceFieldFld.TabIndex = 0
        '
        'ValuesGrp_ValuesFld
        '
        Me.ValuesGrp_ValuesFld.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ValuesGrp_ValuesFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ValuesGrp_ValuesFld.Location = New System.Drawing.Point(10, 28)
        Me.ValuesGrp_ValuesFld.Name = "ValuesGrp_ValuesFld"
        Me.ValuesGrp_ValuesFld.Size = New System.Drawing.Size(733, 142)
        Me.ValuesGrp_ValuesFld.TabIndex = 1
        '
        'DatasourceFieldLbl
        '
        Me.DatasourceFieldLbl.AutoSize = True
        Me.DatasourceFieldLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatasourceFieldLbl.Location = New System.Drawing.Point(22, 24)
        Me.DatasourceFieldLbl.Name = "DatasourceFieldLbl"
        Me.DatasourceFieldLbl.Size = New System.Drawing.Size(74, 17)
        Me.DatasourceFieldLbl.TabIndex = 10009
        Me.DatasourceFieldLbl.Text = "Datasource"
        '
        'SettingsGrp
        '
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_IsOptionalFld)
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_PerformMatchFilterFld)
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_InvertFilterFld)
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_RemoveFilterIfListIsEmptyFld)
        Me.SettingsGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(46, Byte), Integer))
        Me.SettingsGrp.Location = New System.Drawing.Point(25, 260)
        Me.SettingsGrp.Name = "SettingsGrp"
        Me.SettingsGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.SettingsGrp.Size = New System.Drawing.Size(582, 142)
        Me.SettingsGrp.TabIndex = 10010
        Me.SettingsGrp.TabStop = False
        Me.SettingsGrp.Text = "Settings"
        '
        'SettingsGrp_IsOptionalFld
        '
        Me.SettingsGrp_IsOptionalFld.AutoSize = True
        Me.SettingsGrp_IsOptionalFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp_IsOptionalFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SettingsGrp_IsOptionalFld.Location = New System.Drawing.Point(3, 102)
        Me.SettingsGrp_IsOptionalFld.Name = "SettingsGrp_IsOptionalFld"
        Me.SettingsGrp_IsOptionalFld.Size = New System.Drawing.Size(90, 21)
        Me.SettingsGrp_IsOptionalFld.TabIndex = 3
        Me.SettingsGrp_IsOptionalFld.Text = "Is Optional"
        Me.SettingsGrp_IsOptionalFld.UseVisualStyleBackColor = True
        '
        'SettingsGrp_PerformMatchFilterFld
        '
        Me.SettingsGrp_PerformMatchFilterFld.AutoSize = True
        Me.SettingsGrp_PerformMatchFilterFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp_PerformMatchFilterFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SettingsGrp_PerformMatchFilterFld.Location = New System.Drawing.Point(3, 48)
        Me.SettingsGrp_PerformMatchFilterFld.Name = "SettingsGrp_PerformMatchFilterFld"
        Me.SettingsGrp_PerformMatchFilterFld.Size = New System.Drawing.Size(146, 21)
        Me.SettingsGrp_PerformMatchFilterFld.TabIndex = 2
        Me.SettingsGrp_PerformMatchFilterFld.Text = "Perform Match Filter"
        Me.SettingsGrp_PerformMatchFilterFld.UseVisualStyleBackColor = True
        '
        'SettingsGrp_InvertFilterFld
        '
        Me.SettingsGrp_InvertFilterFld.AutoSize = True
        Me.SettingsGrp_InvertFilterFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp_InvertFilterFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SettingsGrp_InvertFilterFld.Location = New System.Drawing.Point(3, 21)
        Me.SettingsGrp_InvertFilterFld.Name = "SettingsGrp_InvertFilterFld"
        Me.SettingsGrp_InvertFilterFld.Size = New System.Drawing.Size(91, 21)
        Me.SettingsGrp_InvertFilterFld.TabIndex = 1
        Me.SettingsGrp_InvertFilterFld.Text = "Invert Filter"
        Me.SettingsGrp_InvertFilterFld.UseVisualStyleBackColor = True
        '
        'SettingsGrp_RemoveFilterIfListIsEmptyFld
        '
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.AutoSize = True
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Location = New System.Drawing.Point(3, 75)
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Name = "SettingsGrp_RemoveFilterIfListIsEmptyFld"
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Size = New System.Drawing.Size(193, 21)
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.TabIndex = 0
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Text = "Remove Filter if List is empty"
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.UseVisualStyleBackColor = True
        '
        'ValuesGrp
        '
        Me.ValuesGrp.Controls.Add(Me.ValuesGrp_ValuesFld)
        Me.ValuesGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValuesGrp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(46, Byte), Integer))
        Me.ValuesGrp.Location = New System.Drawing.Point(25, 74)
        Me.ValuesGrp.Name = "ValuesGrp"
        Me.ValuesGrp.Padding = New System.Windows.Forms.Padding(10)
        Me.ValuesGrp.Size = New System.Drawing.Size(753, 180)
        Me.ValuesGrp.TabIndex = 10011
        Me.ValuesGrp.TabStop = False
        Me.ValuesGrp.Text = "Settings"
        '
        'FilterDatasourceFieldActionForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(800, 730)
        Me.Controls.Add(Me.ValuesGrp)
        Me.Controls.Add(Me.SettingsGrp)
        Me.Controls.Add(Me.DatasourceFieldLbl)
        Me.Controls.Add(Me.DatasourceFieldFld)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FilterDatasourceFieldActionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FilterDatasourceFieldActionForm"
        Me.Controls.SetChildIndex(Me.DatasourceFieldFld, 0)
        Me.Controls.SetChildIndex(Me.DatasourceFieldLbl, 0)
        Me.Controls.SetChildIndex(Me.SettingsGrp, 0)
        Me.Controls.SetChildIndex(Me.ValuesGrp, 0)
        Me.SettingsGrp.ResumeLayout(False)
        Me.SettingsGrp.PerformLayout()
        Me.ValuesGrp.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents DatasourceFieldFld As DatasourceFieldField
    Friend WithEvents ValuesGrp_ValuesFld As ExpressionsField
    Friend WithEvents DatasourceFieldLbl As System.Windows.Forms.Label
    Friend WithEvents SettingsGrp As System.Windows.Forms.GroupBox
    Friend WithEvents SettingsGrp_IsOptionalFld As System.Windows.Forms.CheckBox
    Friend WithEvents SettingsGrp_PerformMatchFilterFld As System.Windows.Forms.CheckBox
    Friend WithEvents SettingsGrp_InvertFilterFld As System.Windows.Forms.CheckBox
    Friend WithEvents SettingsGrp_RemoveFilterIfListIsEmptyFld As System.Windows.Forms.CheckBox
    Friend WithEvents ValuesGrp As System.Windows.Forms.GroupBox
End Class
End Namespace
