Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TableReportElementDataTableCellSettingsForm
    Inherits EntityForm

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TableReportElementDataTableCellSettingsForm))
        Me.GeneralGrp_NameFld = New Global.QuabeTor.Designer.Ui.TextField()
        Me.GeneralGrp_NameLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_SelectorLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_SelectorFld = New Global.QuabeTor.Designer.Ui.DropDownField()
        Me.ContentGrp_CustomValueFld = New System.Windows.Forms.CheckBox()
        Me.ContentGrp_CellValueFld = New Global.QuabeTor.Designer.Ui.ExpressionField()
        Me.GeneralGrp = New System.Windows.Forms.GroupBox()
        Me.CellSelectorGrp = New System.Windows.Forms.GroupBox()
        Me.CellSelectorGrp_ConditionLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_ConditionFld = New Global.QuabeTor.Designer.Ui.ExpressionField()
        Me.CellSelectorGrp_CellTypesPnl = New System.Windows.Forms.Panel()
        Me.CellSelectorGrp_CellTypesBackgroundPnl = New System.Windows.Forms.Panel()
        Me.CellSelectorGrp_CellTypes_FillerFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_SubTotalFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_TotalFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_DataFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld = New System.Windows.Forms.CheckBox()
        Me.CellSelectorGrp_CellTypesLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_ColumnNumbersLbl = New System.Windows.Forms.Label()
        Me.CellSelector_ColumnNumberSeparatorLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_ToColumnNumberFld = New Global.QuabeTor.Designer.Ui.NumberField()
        Me.CellSelectorGrp_FromColumnNumberFld = New Global.QuabeTor.Designer.Ui.NumberField()
        Me.StylingGrp = New System.Windows.Forms.GroupBox()
        Me.StylingGrp_EditCustomStyleBtn = New System.Windows.Forms.Button()
        Me.StylingGrp_GlobalStyleFld = New Global.QuabeTor.Designer.Ui.DropDownField()
        Me.StylingGrp_GlobalStyleLbl = New System.Windows.Forms.Label()
        Me.StylingGrp_ApplicationModeFld = New Global.QuabeTor.Designer.Ui.DropDownField()
        Me.StylingGrp_ApplicationModeLbl = New System.Windows.Forms.Label()
        Me.ContentGrp = New System.Windows.Forms.GroupBox()
        Me.CellSelectorGrp_RowNumbersLbl = New System.Windows.Forms.Label()
        Me.CellSelector_RowNumberSeparatorLbl = New System.Windows.Forms.Label()
        Me.CellSelectorGrp_ToRowNumberFld = New Global.QuabeTor.Designer.Ui.NumberField()
        Me.CellSelectorGrp_FromRowNumberFld = New Global.QuabeTor.Designer.Ui.NumberField()
        Me.GeneralGrp.SuspendLayout()
        Me.CellSelectorGrp.SuspendLayout()
        Me.CellSelectorGrp_CellTypesPnl.SuspendLayout()
        Me.CellSelectorGrp_CellTypesBackgroundPnl.SuspendLayout()
        Me.StylingGrp.SuspendLayout()
        Me.ContentGrp.SuspendLayout()
        Me.SuspendLayout()
        '
        'GeneralGrp_NameFld
        '
        Me.GeneralGrp_NameFld.BackColor = System.Drawing.Color.Gainsboro
        Me.GeneralGrp_NameFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GeneralGrp_NameFld.Location = New System.Drawing.Point(162, 25)
        Me.GeneralGrp_NameFld.Name = "GeneralGrp_NameFld"
        Me.GeneralGrp_NameFld.Size = New System.Drawing.Size(436, 27)
        Me.GeneralGrp_NameFld.TabIndex = 0
        Me.GeneralGrp_NameFld.Value = ""
        '
        'GeneralGrp_NameLbl
        '
        Me.GeneralGrp_NameLbl.AutoSize = True
        Me.GeneralGrp_NameLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GeneralGrp_NameLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GeneralGrp_NameLbl.Location = New System.Drawing.Point(21, 30)
        Me.GeneralGrp_NameLbl.Name = "GeneralGrp_NameLbl"
        Me.GeneralGrp_NameLbl.Size = New System.Drawing.Size(51, 17)
        Me.GeneralGrp_NameLbl.TabIndex = 10011
        Me.GeneralGrp_NameLbl.Text = "Name#"
        '
        'CellSelectorGrp_SelectorLbl
        '
        Me.CellSelectorGrp_SelectorLbl.AutoSize = True
        Me.CellSelectorGrp_SelectorLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp_SelectorLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_SelectorLbl.Location = New System.Drawing.Point(22, 31)
        Me.CellSelectorGrp_SelectorLbl.Name = "CellSelectorGrp_SelectorLbl"
        Me.CellSelectorGrp_SelectorLbl.Size = New System.Drawing.Size(63, 17)
        Me.CellSelectorGrp_SelectorLbl.TabIndex = 10013
        Me.CellSelectorGrp_SelectorLbl.Text = "Selector#"
        '
        'CellSelectorGrp_SelectorFld
        '
        Me.CellSelectorGrp_SelectorFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_SelectorFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CellSelectorGrp_SelectorFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_SelectorFld.Location = New System.Drawing.Point(162, 26)
        Me.CellSelectorGrp_SelectorFld.Name = "CellSelectorGrp_SelectorFld"
        Me.CellSelectorGrp_SelectorFld.Size = New System.Drawing.Size(436, 27)
        Me.CellSelectorGrp_SelectorFld.TabIndex = 1
        '
        'ContentGrp_CustomValueFld
        '
        Me.ContentGrp_CustomValueFld.AutoSize = True
        Me.ContentGrp_CustomValueFld.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ContentGrp_CustomValueFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ContentGrp_CustomValueFld.Location = New System.Drawing.Point(24, 29)
        Me.ContentGrp_CustomValueFld.Name = "ContentGrp_CustomValueFld"
        Me.ContentGrp_CustomValueFld.Size = New System.Drawing.Size(114, 21)
        Me.ContentGrp_CustomValueFld.TabIndex = 6
        Me.ContentGrp_CustomValueFld.Text = "Custom Value#"
        Me.ContentGrp_CustomValueFld.UseVisualStyleBackColor = True
        '
        'ContentGrp_CellValueFld
        '
        Me.ContentGrp_CellValueFld.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentGrp_CellValueFld.Enabled = False
        Me.ContentGrp_CellValueFld.ExpressionType = Global.QuabeTor.Designer.Data.ExpressionType.CustomDataTableCellValue
        Me.ContentGrp_CellValueFld.Location = New System.Drawing.Point(162, 25)
        Me.ContentGrp_CellValueFld.Name = "ContentGrp_CellValueFld"
        Me.ContentGrp_CellValueFld.Size = New System.Drawing.Size(436, 27)
        Me.ContentGrp_CellValueFld.TabIndex = 7
        Me.ContentGrp_CellValueFld.Value = Nothing
        '
        'GeneralGrp
        '
        Me.GeneralGrp.Controls.Add(Me.GeneralGrp_NameFld)
        Me.GeneralGrp.Controls.Add(Me.GeneralGrp_NameLbl)
        Me.GeneralGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GeneralGrp.ForeColor = System.Drawing.Color.FromArgb(75, 122, 46)
        Me.GeneralGrp.Location = New System.Drawing.Point(12, 12)
        Me.GeneralGrp.Name = "GeneralGrp"
        Me.GeneralGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.GeneralGrp.Size = New System.Drawing.Size(619, 67)
        Me.GeneralGrp.TabIndex = 10016
        Me.GeneralGrp.TabStop = False
        Me.GeneralGrp.Text = "General#"
        '
        'CellSelectorGrp
        '
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_RowNumbersLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelector_RowNumberSeparatorLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_ToRowNumberFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_FromRowNumberFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_ConditionLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_ConditionFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_CellTypesPnl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_CellTypesLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_ColumnNumbersLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelector_ColumnNumberSeparatorLbl)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_ToColumnNumberFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_FromColumnNumberFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_SelectorFld)
        Me.CellSelectorGrp.Controls.Add(Me.CellSelectorGrp_SelectorLbl)
        Me.CellSelectorGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp.ForeColor = System.Drawing.Color.FromArgb(75, 122, 46)
        Me.CellSelectorGrp.Location = New System.Drawing.Point(12, 98)
        Me.CellSelectorGrp.Name = "CellSelectorGrp"
        Me.CellSelectorGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.CellSelectorGrp.Size = New System.Drawing.Size(619, 352)
        Me.CellSelectorGrp.TabIndex = 10017
        Me.CellSelectorGrp.TabStop = False
        Me.CellSelectorGrp.Text = "Cell Selector#"
        '
        'CellSelectorGrp_ConditionLbl
        '
        Me.CellSelectorGrp_ConditionLbl.AutoSize = True
        Me.CellSelectorGrp_ConditionLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp_ConditionLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_ConditionLbl.Location = New System.Drawing.Point(20, 256)
        Me.CellSelectorGrp_ConditionLbl.Name = "CellSelectorGrp_ConditionLbl"
        Me.CellSelectorGrp_ConditionLbl.Size = New System.Drawing.Size(72, 17)
        Me.CellSelectorGrp_ConditionLbl.TabIndex = 10021
        Me.CellSelectorGrp_ConditionLbl.Text = "Condition#"
        '
        'CellSelectorGrp_ConditionFld
        '
        Me.CellSelectorGrp_ConditionFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_ConditionFld.ExpressionType = Global.QuabeTor.Designer.Data.ExpressionType.DataTableCellSelectorCondition
        Me.CellSelectorGrp_ConditionFld.Location = New System.Drawing.Point(24, 276)
        Me.CellSelectorGrp_ConditionFld.Name = "CellSelectorGrp_ConditionFld"
        Me.CellSelectorGrp_ConditionFld.Size = New System.Drawing.Size(167, 27)
        Me.CellSelectorGrp_ConditionFld.TabIndex = 5
        Me.CellSelectorGrp_ConditionFld.Value = Nothing
        '
        'CellSelectorGrp_CellTypesPnl
        '
        Me.CellSelectorGrp_CellTypesPnl.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_CellTypesPnl.Controls.Add(Me.CellSelectorGrp_CellTypesBackgroundPnl)
        Me.CellSelectorGrp_CellTypesPnl.Location = New System.Drawing.Point(212, 155)
        Me.CellSelectorGrp_CellTypesPnl.Name = "CellSelectorGrp_CellTypesPnl"
        Me.CellSelectorGrp_CellTypesPnl.Padding = New System.Windows.Forms.Padding(1)
        Me.CellSelectorGrp_CellTypesPnl.Size = New System.Drawing.Size(372, 189)
        Me.CellSelectorGrp_CellTypesPnl.TabIndex = 10020
        '
        'CellSelectorGrp_CellTypesBackgroundPnl
        '
        Me.CellSelectorGrp_CellTypesBackgroundPnl.BackColor = System.Drawing.SystemColors.Window
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_FillerFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_SubTotalFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_TotalFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_DataFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Controls.Add(Me.CellSelectorGrp_CellTypes_DataTopHeaderFld)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Location = New System.Drawing.Point(1, 1)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Name = "CellSelectorGrp_CellTypesBackgroundPnl"
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.Size = New System.Drawing.Size(370, 187)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.TabIndex = 0
        '
        'CellSelectorGrp_CellTypes_FillerFld
        '
        Me.CellSelectorGrp_CellTypes_FillerFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_FillerFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_FillerFld.Location = New System.Drawing.Point(3, 162)
        Me.CellSelectorGrp_CellTypes_FillerFld.Name = "CellSelectorGrp_CellTypes_FillerFld"
        Me.CellSelectorGrp_CellTypes_FillerFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_FillerFld.TabIndex = 9
        Me.CellSelectorGrp_CellTypes_FillerFld.Text = "Filler#"
        Me.CellSelectorGrp_CellTypes_FillerFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_SubTotalFld
        '
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_SubTotalFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Location = New System.Drawing.Point(5, 144)
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Name = "CellSelectorGrp_CellTypes_SubTotalFld"
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_SubTotalFld.TabIndex = 8
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Text = "Sub-Totals#"
        Me.CellSelectorGrp_CellTypes_SubTotalFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_TotalFld
        '
        Me.CellSelectorGrp_CellTypes_TotalFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_TotalFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_TotalFld.Location = New System.Drawing.Point(5, 126)
        Me.CellSelectorGrp_CellTypes_TotalFld.Name = "CellSelectorGrp_CellTypes_TotalFld"
        Me.CellSelectorGrp_CellTypes_TotalFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_TotalFld.TabIndex = 7
        Me.CellSelectorGrp_CellTypes_TotalFld.Text = "Totals#"
        Me.CellSelectorGrp_CellTypes_TotalFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_DataFld
        '
        Me.CellSelectorGrp_CellTypes_DataFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_DataFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_DataFld.Location = New System.Drawing.Point(5, 108)
        Me.CellSelectorGrp_CellTypes_DataFld.Name = "CellSelectorGrp_CellTypes_DataFld"
        Me.CellSelectorGrp_CellTypes_DataFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_DataFld.TabIndex = 6
        Me.CellSelectorGrp_CellTypes_DataFld.Text = "Data#"
        Me.CellSelectorGrp_CellTypes_DataFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Location = New System.Drawing.Point(5, 91)
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Name = "CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld"
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.TabIndex = 5
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Text = "Sub-Totals Left Header#"
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_TotalsLeftHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Location = New System.Drawing.Point(5, 73)
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Name = "CellSelectorGrp_CellTypes_TotalsLeftHeaderFld"
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.TabIndex = 4
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Text = "Totals Left Header#"
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_DataLeftHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Location = New System.Drawing.Point(5, 55)
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Name = "CellSelectorGrp_CellTypes_DataLeftHeaderFld"
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.TabIndex = 3
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Text = "Data Left Header#"
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Location = New System.Drawing.Point(5, 38)
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Name = "CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld"
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.TabIndex = 2
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Text = "Sub-Totals Top Header#"
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_TotalsTopHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Location = New System.Drawing.Point(5, 20)
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Name = "CellSelectorGrp_CellTypes_TotalsTopHeaderFld"
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.TabIndex = 1
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Text = "Totals Top Header#"
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypes_DataTopHeaderFld
        '
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Location = New System.Drawing.Point(5, 2)
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Name = "CellSelectorGrp_CellTypes_DataTopHeaderFld"
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Size = New System.Drawing.Size(345, 22)
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.TabIndex = 0
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Text = "Data Top Header#"
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.UseVisualStyleBackColor = True
        '
        'CellSelectorGrp_CellTypesLbl
        '
        Me.CellSelectorGrp_CellTypesLbl.AutoSize = True
        Me.CellSelectorGrp_CellTypesLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp_CellTypesLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_CellTypesLbl.Location = New System.Drawing.Point(22, 131)
        Me.CellSelectorGrp_CellTypesLbl.Name = "CellSelectorGrp_CellTypesLbl"
        Me.CellSelectorGrp_CellTypesLbl.Size = New System.Drawing.Size(74, 17)
        Me.CellSelectorGrp_CellTypesLbl.TabIndex = 10019
        Me.CellSelectorGrp_CellTypesLbl.Text = "Cell Types#"
        '
        'CellSelectorGrp_ColumnNumbersLbl
        '
        Me.CellSelectorGrp_ColumnNumbersLbl.AutoSize = True
        Me.CellSelectorGrp_ColumnNumbersLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp_ColumnNumbersLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_ColumnNumbersLbl.Location = New System.Drawing.Point(22, 64)
        Me.CellSelectorGrp_ColumnNumbersLbl.Name = "CellSelectorGrp_ColumnNumbersLbl"
        Me.CellSelectorGrp_ColumnNumbersLbl.Size = New System.Drawing.Size(118, 17)
        Me.CellSelectorGrp_ColumnNumbersLbl.TabIndex = 10017
        Me.CellSelectorGrp_ColumnNumbersLbl.Text = "Column Numbers#"
        '
        'CellSelector_ColumnNumberSeparatorLbl
        '
        Me.CellSelector_ColumnNumberSeparatorLbl.AutoSize = True
        Me.CellSelector_ColumnNumberSeparatorLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelector_ColumnNumberSeparatorLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelector_ColumnNumberSeparatorLbl.Location = New System.Drawing.Point(373, 64)
        Me.CellSelector_ColumnNumberSeparatorLbl.Name = "CellSelector_ColumnNumberSeparatorLbl"
        Me.CellSelector_ColumnNumberSeparatorLbl.Size = New System.Drawing.Size(13, 17)
        Me.CellSelector_ColumnNumberSeparatorLbl.TabIndex = 10016
        Me.CellSelector_ColumnNumberSeparatorLbl.Text = "-"
        '
        'CellSelectorGrp_ToColumnNumberFld
        '
        Me.CellSelectorGrp_ToColumnNumberFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_ToColumnNumberFld.Location = New System.Drawing.Point(398, 59)
        Me.CellSelectorGrp_ToColumnNumberFld.Name = "CellSelectorGrp_ToColumnNumberFld"
        Me.CellSelectorGrp_ToColumnNumberFld.Size = New System.Drawing.Size(200, 27)
        Me.CellSelectorGrp_ToColumnNumberFld.TabIndex = 3
        Me.CellSelectorGrp_ToColumnNumberFld.Value = 0
        '
        'CellSelectorGrp_FromColumnNumberFld
        '
        Me.CellSelectorGrp_FromColumnNumberFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_FromColumnNumberFld.Location = New System.Drawing.Point(162, 59)
        Me.CellSelectorGrp_FromColumnNumberFld.Name = "CellSelectorGrp_FromColumnNumberFld"
        Me.CellSelectorGrp_FromColumnNumberFld.Size = New System.Drawing.Size(200, 27)
        Me.CellSelectorGrp_FromColumnNumberFld.TabIndex = 2
        Me.CellSelectorGrp_FromColumnNumberFld.Value = 0
        '
        'StylingGrp
        '
        Me.StylingGrp.Controls.Add(Me.StylingGrp_EditCustomStyleBtn)
        Me.StylingGrp.Controls.Add(Me.StylingGrp_GlobalStyleFld)
        Me.StylingGrp.Controls.Add(Me.StylingGrp_GlobalStyleLbl)
        Me.StylingGrp.Controls.Add(Me.StylingGrp_ApplicationModeFld)
        Me.StylingGrp.Controls.Add(Me.StylingGrp_ApplicationModeLbl)
        Me.StylingGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StylingGrp.ForeColor = System.Drawing.Color.FromArgb(75, 122, 46)
        Me.StylingGrp.Location = New System.Drawing.Point(12, 543)
        Me.StylingGrp.Name = "StylingGrp"
        Me.StylingGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.StylingGrp.Size = New System.Drawing.Size(619, 118)
        Me.StylingGrp.TabIndex = 10018
        Me.StylingGrp.TabStop = False
        Me.StylingGrp.Text = "Styling#"
        '
        'StylingGrp_EditCustomStyleBtn
        '
        Me.StylingGrp_EditCustomStyleBtn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.StylingGrp_EditCustomStyleBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.StylingGrp_EditCustomStyleBtn.Image = My.Resources.Resources.Image_Edit_016
        Me.StylingGrp_EditCustomStyleBtn.Location = New System.Drawing.Point(535, 60)
        Me.StylingGrp_EditCustomStyleBtn.Name = "StylingGrp_EditCustomStyleBtn"
        Me.StylingGrp_EditCustomStyleBtn.Size = New System.Drawing.Size(28, 26)
        Me.StylingGrp_EditCustomStyleBtn.TabIndex = 10
        Me.StylingGrp_EditCustomStyleBtn.UseVisualStyleBackColor = True
        '
        'StylingGrp_GlobalStyleFld
        '
        Me.StylingGrp_GlobalStyleFld.BackColor = System.Drawing.Color.Gainsboro
        Me.StylingGrp_GlobalStyleFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StylingGrp_GlobalStyleFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.StylingGrp_GlobalStyleFld.Location = New System.Drawing.Point(162, 60)
        Me.StylingGrp_GlobalStyleFld.Name = "StylingGrp_GlobalStyleFld"
        Me.StylingGrp_GlobalStyleFld.Size = New System.Drawing.Size(401, 27)
        Me.StylingGrp_GlobalStyleFld.TabIndex = 9
        '
        'StylingGrp_GlobalStyleLbl
        '
        Me.StylingGrp_GlobalStyleLbl.AutoSize = True
        Me.StylingGrp_GlobalStyleLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StylingGrp_GlobalStyleLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.StylingGrp_GlobalStyleLbl.Location = New System.Drawing.Point(21, 64)
        Me.StylingGrp_GlobalStyleLbl.Name = "StylingGrp_GlobalStyleLbl"
        Me.StylingGrp_GlobalStyleLbl.Size = New System.Drawing.Size(85, 17)
        Me.StylingGrp_GlobalStyleLbl.TabIndex = 10017
        Me.StylingGrp_GlobalStyleLbl.Text = "Global Style#"
        '
        'StylingGrp_ApplicationModeFld
        '
        Me.StylingGrp_ApplicationModeFld.BackColor = System.Drawing.Color.Gainsboro
        Me.StylingGrp_ApplicationModeFld.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.StylingGrp_ApplicationModeFld.ForeColor = System.Drawing.SystemColors.ControlText
        Me.StylingGrp_ApplicationModeFld.Location = New System.Drawing.Point(162, 27)
        Me.StylingGrp_ApplicationModeFld.Name = "StylingGrp_ApplicationModeFld"
        Me.StylingGrp_ApplicationModeFld.Size = New System.Drawing.Size(401, 27)
        Me.StylingGrp_ApplicationModeFld.TabIndex = 8
        '
        'StylingGrp_ApplicationModeLbl
        '
        Me.StylingGrp_ApplicationModeLbl.AutoSize = True
        Me.StylingGrp_ApplicationModeLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StylingGrp_ApplicationModeLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.StylingGrp_ApplicationModeLbl.Location = New System.Drawing.Point(21, 31)
        Me.StylingGrp_ApplicationModeLbl.Name = "StylingGrp_ApplicationModeLbl"
        Me.StylingGrp_ApplicationModeLbl.Size = New System.Drawing.Size(51, 17)
        Me.StylingGrp_ApplicationModeLbl.TabIndex = 10015
        Me.StylingGrp_ApplicationModeLbl.Text = "Mode#"
        '
        'ContentGrp
        '
        Me.ContentGrp.Controls.Add(Me.ContentGrp_CellValueFld)
        Me.ContentGrp.Controls.Add(Me.ContentGrp_CustomValueFld)
        Me.ContentGrp.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ContentGrp.ForeColor = System.Drawing.Color.FromArgb(75, 122, 46)
        Me.ContentGrp.Location = New System.Drawing.Point(12, 456)
        Me.ContentGrp.Name = "ContentGrp"
        Me.ContentGrp.Padding = New System.Windows.Forms.Padding(0)
        Me.ContentGrp.Size = New System.Drawing.Size(619, 81)
        Me.ContentGrp.TabIndex = 10019
        Me.ContentGrp.TabStop = False
        Me.ContentGrp.Text = "Content#"
        '
        'CellSelectorGrp_RowNumbersLbl
        '
        Me.CellSelectorGrp_RowNumbersLbl.AutoSize = True
        Me.CellSelectorGrp_RowNumbersLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelectorGrp_RowNumbersLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelectorGrp_RowNumbersLbl.Location = New System.Drawing.Point(22, 97)
        Me.CellSelectorGrp_RowNumbersLbl.Name = "CellSelectorGrp_RowNumbersLbl"
        Me.CellSelectorGrp_RowNumbersLbl.Size = New System.Drawing.Size(99, 17)
        Me.CellSelectorGrp_RowNumbersLbl.TabIndex = 10025
        Me.CellSelectorGrp_RowNumbersLbl.Text = "Row Numbers#"
        '
        'CellSelector_RowNumberSeparatorLbl
        '
        Me.CellSelector_RowNumberSeparatorLbl.AutoSize = True
        Me.CellSelector_RowNumberSeparatorLbl.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CellSelector_RowNumberSeparatorLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CellSelector_RowNumberSeparatorLbl.Location = New System.Drawing.Point(373, 97)
        Me.CellSelector_RowNumberSeparatorLbl.Name = "CellSelector_RowNumberSeparatorLbl"
        Me.CellSelector_RowNumberSeparatorLbl.Size = New System.Drawing.Size(13, 17)
        Me.CellSelector_RowNumberSeparatorLbl.TabIndex = 10024
        Me.CellSelector_RowNumberSeparatorLbl.Text = "-"
        '
        'CellSelectorGrp_ToRowNumberFld
        '
        Me.CellSelectorGrp_ToRowNumberFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_ToRowNumberFld.Location = New System.Drawing.Point(398, 92)
        Me.CellSelectorGrp_ToRowNumberFld.Name = "CellSelectorGrp_ToRowNumberFld"
        Me.CellSelectorGrp_ToRowNumberFld.Size = New System.Drawing.Size(200, 27)
        Me.CellSelectorGrp_ToRowNumberFld.TabIndex = 10023
        Me.CellSelectorGrp_ToRowNumberFld.Value = 0
        '
        'CellSelectorGrp_FromRowNumberFld
        '
        Me.CellSelectorGrp_FromRowNumberFld.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSelectorGrp_FromRowNumberFld.Location = New System.Drawing.Point(162, 92)
        Me.CellSelectorGrp_FromRowNumberFld.Name = "CellSelectorGrp_FromRowNumberFld"
        Me.CellSelectorGrp_FromRowNumberFld.Size = New System.Drawing.Size(200, 27)
        Me.CellSelectorGrp_FromRowNumberFld.TabIndex = 10022
        Me.CellSelectorGrp_FromRowNumberFld.Value = 0
        '
        'TableReportElementDataTableCellSettingsForm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(652, 697)
        Me.Controls.Add(Me.ContentGrp)
        Me.Controls.Add(Me.StylingGrp)
        Me.Controls.Add(Me.CellSelectorGrp)
        Me.Controls.Add(Me.GeneralGrp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "TableReportElementDataTableCellSettingsForm"
        Me.Text = "TableReportElementDataTableCellSettingsForm"
        Me.Controls.SetChildIndex(Me.GeneralGrp, 0)
        Me.Controls.SetChildIndex(Me.CellSelectorGrp, 0)
        Me.Controls.SetChildIndex(Me.StylingGrp, 0)
        Me.Controls.SetChildIndex(Me.ContentGrp, 0)
        Me.GeneralGrp.ResumeLayout(False)
        Me.GeneralGrp.PerformLayout()
        Me.CellSelectorGrp.ResumeLayout(False)
        Me.CellSelectorGrp.PerformLayout()
        Me.CellSelectorGrp_CellTypesPnl.ResumeLayout(False)
        Me.CellSelectorGrp_CellTypesBackgroundPnl.ResumeLayout(False)
        Me.StylingGrp.ResumeLayout(False)
        Me.StylingGrp.PerformLayout()
        Me.ContentGrp.ResumeLayout(False)
        Me.ContentGrp.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GeneralGrp_NameFld As Global.QuabeTor.Designer.Ui.TextField
    Friend WithEvents GeneralGrp_NameLbl As Label
    Friend WithEvents CellSelectorGrp_SelectorLbl As Label
    Friend WithEvents CellSelectorGrp_SelectorFld As DropDownField
    Friend WithEvents ContentGrp_CustomValueFld As CheckBox
    Friend WithEvents ContentGrp_CellValueFld As ExpressionField
    Friend WithEvents GeneralGrp As GroupBox
    Friend WithEvents CellSelectorGrp As GroupBox
    Friend WithEvents StylingGrp As GroupBox
    Friend WithEvents ContentGrp As GroupBox
    Friend WithEvents StylingGrp_ApplicationModeFld As DropDownField
    Friend WithEvents StylingGrp_ApplicationModeLbl As Label
    Friend WithEvents CellSelectorGrp_ColumnNumbersLbl As Label
    Friend WithEvents CellSelector_ColumnNumberSeparatorLbl As Label
    Friend WithEvents CellSelectorGrp_ToColumnNumberFld As NumberField
    Friend WithEvents CellSelectorGrp_FromColumnNumberFld As NumberField
    Friend WithEvents CellSelectorGrp_CellTypesLbl As Label
    Friend WithEvents CellSelectorGrp_CellTypesPnl As Panel
    Friend WithEvents CellSelectorGrp_CellTypesBackgroundPnl As Panel
    Friend WithEvents StylingGrp_GlobalStyleFld As DropDownField
    Friend WithEvents StylingGrp_GlobalStyleLbl As Label
    Friend WithEvents StylingGrp_EditCustomStyleBtn As Button
    Friend WithEvents CellSelectorGrp_ConditionFld As ExpressionField
    Friend WithEvents CellSelectorGrp_ConditionLbl As Label
    Friend WithEvents CellSelectorGrp_CellTypes_TotalsTopHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_DataTopHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_TotalsLeftHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_DataLeftHeaderFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_FillerFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_SubTotalFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_TotalFld As CheckBox
    Friend WithEvents CellSelectorGrp_CellTypes_DataFld As CheckBox
    Friend WithEvents CellSelectorGrp_RowNumbersLbl As Label
    Friend WithEvents CellSelector_RowNumberSeparatorLbl As Label
    Friend WithEvents CellSelectorGrp_ToRowNumberFld As NumberField
    Friend WithEvents CellSelectorGrp_FromRowNumberFld As NumberField
End Class
End Namespace
