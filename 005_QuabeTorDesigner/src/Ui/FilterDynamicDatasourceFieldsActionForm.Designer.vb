Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FilterDynamicDatasourceFieldsActionForm
    Inherits QuabeTor.Designer.Ui.EntityForm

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FilterDynamicDatasourceFieldsActionForm))
        Me.TargetDatasourceLbl = New System.Windows.Forms.Label()
        Me.SettingsGrp = New System.Windows.Forms.GroupBox()
        Me.SettingsGrp_IsOptionalFld = New System.Windows.Forms.CheckBox()
        Me.SettingsGrp_PerformMatchFilterFld = New System.Windows.Forms.CheckBox()
        Me.SettingsGrp_InvertFilterFld = New System.Windows.Forms.CheckBox()
        Me.SourceDatasourceFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.FieldNamesFieldNameFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.SourceDatasourceLbl = New System.Windows.Forms.Label()
        Me.FieldNamesFieldNameLbl = New System.Windows.Forms.Label()
        Me.TargetDatasourceFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.ValuesFieldNameFld = New QuabeTor.Designer.Ui.DropDownField()
        Me.ValuesFieldNameLbl = New System.Windows.Forms.Label()
        Me.SettingsGrp.SuspendLayout()
        Me.SuspendLayout()
        '
        'TargetDatasourceLbl
        '
        Me.TargetDatasourceLbl.AutoSize = True
        Me.TargetDatasourceLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TargetDatasourceLbl.Location = New System.Drawing.Point(22, 24)
        Me.TargetDatasourceLbl.Name = "TargetDatasourceLbl"
        Me.TargetDatasourceLbl.Size = New System.Drawing.Size(74, 17)
        Me.TargetDatasourceLbl.TabIndex = 10009
        Me.TargetDatasourceLbl.Text = "Datasource"
        '
        'SettingsGrp
        '
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_IsOptionalFld)
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_PerformMatchFilterFld)
        Me.SettingsGrp.Controls.Add(Me.SettingsGrp_InvertFilterFld)
        Me.SettingsGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(122, Byte), Integer), CType(CType(46, Byte), Integer))
        Me.SettingsGrp.Location = New System.Drawing.Point(25, 260)
        Me.SettingsGrp.Name = "SettingsGrp"
        Me.SettingsGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.SettingsGrp.Size = New System.Drawing.Size(582, 102)
        Me.SettingsGrp.TabIndex = 10010
        Me.SettingsGrp.TabStop = False
        Me.SettingsGrp.Text = "Settings"
        '
        'SettingsGrp_IsOptionalFld
        '
        Me.SettingsGrp_IsOptionalFld.AutoSize = True
        Me.SettingsGrp_IsOptionalFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SettingsGrp_IsOptionalFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.SettingsGrp_IsOptionalFld.Location = New System.Drawing.Point(3, 75)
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
        'SourceDatasourceFld
        '
        Me.SourceDatasourceFld.BackColor = System.Drawing.Color.Gainsboro
        Me.SourceDatasourceFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SourceDatasourceFld.Location = New System.Drawing.Point(205, 57)
        Me.SourceDatasourceFld.Name = "SourceDatasourceFld"
        Me.SourceDatasourceFld.Size = New System.Drawing.Size(549, 27)
        Me.SourceDatasourceFld.TabIndex = 10011
        '
        'FieldNamesFieldNameFld
        '
        Me.FieldNamesFieldNameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.FieldNamesFieldNameFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.FieldNamesFieldNameFld.Location = New System.Drawing.Point(205, 90)
        Me.FieldNamesFieldNameFld.Name = "FieldNamesFieldNameFld"
        Me.FieldNamesFieldNameFld.Size = New System.Drawing.Size(549, 27)
        Me.FieldNamesFieldNameFld.TabIndex = 10012
        '
        'SourceDatasourceLbl
        '
        Me.SourceDatasourceLbl.AutoSize = True
        Me.SourceDatasourceLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SourceDatasourceLbl.Location = New System.Drawing.Point(25, 57)
        Me.SourceDatasourceLbl.Name = "SourceDatasourceLbl"
        Me.SourceDatasourceLbl.Size = New System.Drawing.Size(74, 17)
        Me.SourceDatasourceLbl.TabIndex = 10013
        Me.SourceDatasourceLbl.Text = "Datasource"
        '
        'FieldNamesFieldNameLbl
        '
        Me.FieldNamesFieldNameLbl.AutoSize = True
        Me.FieldNamesFieldNameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FieldNamesFieldNameLbl.Location = New System.Drawing.Point(25, 90)
        Me.FieldNamesFieldNameLbl.Name = "FieldNamesFieldNameLbl"
        Me.FieldNamesFieldNameLbl.Size = New System.Drawing.Size(74, 17)
        Me.FieldNamesFieldNameLbl.TabIndex = 10014
        Me.FieldNamesFieldNameLbl.Text = "Datasource"
        '
        'TargetDatasourceFld
        '
        Me.TargetDatasourceFld.BackColor = System.Drawing.Color.Gainsboro
        Me.TargetDatasourceFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TargetDatasourceFld.Location = New System.Drawing.Point(205, 24)
        Me.TargetDatasourceFld.Name = "TargetDatasourceFld"
        Me.TargetDatasourceFld.Size = New System.Drawing.Size(549, 27)
        Me.TargetDatasourceFld.TabIndex = 10015
        '
        'ValuesFieldNameFld
        '
        Me.ValuesFieldNameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ValuesFieldNameFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ValuesFieldNameFld.Location = New System.Drawing.Point(205, 123)
        Me.ValuesFieldNameFld.Name = "ValuesFieldNameFld"
        Me.ValuesFieldNameFld.Size = New System.Drawing.Size(549, 27)
        Me.ValuesFieldNameFld.TabIndex = 10016
        '
        'ValuesFieldNameLbl
        '
        Me.ValuesFieldNameLbl.AutoSize = True
        Me.ValuesFieldNameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ValuesFieldNameLbl.Location = New System.Drawing.Point(25, 123)
        Me.ValuesFieldNameLbl.Name = "ValuesFieldNameLbl"
        Me.ValuesFieldNameLbl.Size = New System.Drawing.Size(74, 17)
        Me.ValuesFieldNameLbl.TabIndex = 10017
        Me.ValuesFieldNameLbl.Text = "Datasource"
        '
        'FilterDynamicDatasourceFieldsActionForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(800, 730)
        Me.Controls.Add(Me.ValuesFieldNameLbl)
        Me.Controls.Add(Me.ValuesFieldNameFld)
        Me.Controls.Add(Me.TargetDatasourceFld)
        Me.Controls.Add(Me.FieldNamesFieldNameLbl)
        Me.Controls.Add(Me.SourceDatasourceLbl)
        Me.Controls.Add(Me.FieldNamesFieldNameFld)
        Me.Controls.Add(Me.SourceDatasourceFld)
        Me.Controls.Add(Me.SettingsGrp)
        Me.Controls.Add(Me.TargetDatasourceLbl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FilterDynamicDatasourceFieldsActionForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FilterDynamicDatasourceFieldsActionForm"
        Me.Controls.SetChildIndex(Me.TargetDatasourceLbl, 0)
        Me.Controls.SetChildIndex(Me.SettingsGrp, 0)
        Me.Controls.SetChildIndex(Me.SourceDatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.FieldNamesFieldNameFld, 0)
        Me.Controls.SetChildIndex(Me.SourceDatasourceLbl, 0)
        Me.Controls.SetChildIndex(Me.FieldNamesFieldNameLbl, 0)
        Me.Controls.SetChildIndex(Me.TargetDatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.ValuesFieldNameFld, 0)
        Me.Controls.SetChildIndex(Me.ValuesFieldNameLbl, 0)
        Me.SettingsGrp.ResumeLayout(False)
        Me.SettingsGrp.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TargetDatasourceLbl As Label
    Friend WithEvents SettingsGrp As GroupBox
    Friend WithEvents SettingsGrp_IsOptionalFld As CheckBox
    Friend WithEvents SettingsGrp_PerformMatchFilterFld As CheckBox
    Friend WithEvents SettingsGrp_InvertFilterFld As CheckBox
    Friend WithEvents SourceDatasourceFld As DropDownField
    Friend WithEvents FieldNamesFieldNameFld As DropDownField
    Friend WithEvents SourceDatasourceLbl As Label
    Friend WithEvents FieldNamesFieldNameLbl As Label
    Friend WithEvents TargetDatasourceFld As DropDownField
    Friend WithEvents ValuesFieldNameFld As DropDownField
    Friend WithEvents ValuesFieldNameLbl As Label
End Class
End Namespace
