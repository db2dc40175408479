Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RepeaterReportElementPropertyGrid
  Inherits PropertyGrid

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
    Me.SettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
    Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
    Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
    Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
    Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
    Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
    Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
    Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
    Me.LevelsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
    Me.LevelsCtg_LevelsEdt = New QuabeTor.Designer.Ui.RepeaterReportElementLevelsPropertyGridEditor()
    Me.SettingsCtg_NumberOfRepeatedItemsFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
    Me.SuspendLayout
    '
    'SettingsCtg
    '
    Me.SettingsCtg.BackColor = System.Drawing.Color.Gainsboro
    Me.SettingsCtg.Location = New System.Drawing.Point(-3, 379)
    Me.SettingsCtg.Name = "SettingsCtg"
    Me.SettingsCtg.Size = New System.Drawing.Size(485, 25)
    Me.SettingsCtg.TabIndex = 7
    Me.SettingsCtg.Tag = ""
    Me.SettingsCtg.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.Settings@]"
    '
    'PreparationActionsCtg_FailOnFilterExceptionFld
    '
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer))
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(0, 349)
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.PreparationActions.FailOnFilterEx"& _ 
        "ception.Title@]"
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.RepeaterReportElementPropertyGrid.PreparationActions.FailOnFilterEx"& _ 
        "ception.Tooltip@]"
    Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = false
    '
    'PreparationActionsCtg_PreparationActionsEdt
    '
    Me.PreparationActionsCtg_PreparationActionsEdt.Location = New System.Drawing.Point(10, 168)
    Me.PreparationActionsCtg_PreparationActionsEdt.Name = "PreparationActionsCtg_PreparationActionsEdt"
    Me.PreparationActionsCtg_PreparationActionsEdt.Size = New System.Drawing.Size(472, 175)
    Me.PreparationActionsCtg_PreparationActionsEdt.TabIndex = 5
    Me.PreparationActionsCtg_PreparationActionsEdt.Tag = "5"
    '
    'PreparationActionsCtg
    '
    Me.PreparationActionsCtg.BackColor = System.Drawing.Color.Gainsboro
    Me.PreparationActionsCtg.Location = New System.Drawing.Point(10, 146)
    Me.PreparationActionsCtg.Name = "PreparationActionsCtg"
    Me.PreparationActionsCtg.Size = New System.Drawing.Size(305, 25)
    Me.PreparationActionsCtg.TabIndex = 4
    Me.PreparationActionsCtg.Tag = "4"
    Me.PreparationActionsCtg.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.PreparationActions@]"
    '
    'GeneralCtg_ConditionFld
    '
    Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer))
    Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
    Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(0, 116)
    Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
    Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
    Me.GeneralCtg_ConditionFld.TabIndex = 3
    Me.GeneralCtg_ConditionFld.Tag = "3"
    Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Condition.Title@]"
    Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Condition.Tooltip@]"
    Me.GeneralCtg_ConditionFld.Value = Nothing
    '
    'GeneralCtg
    '
    Me.GeneralCtg.BackColor = System.Drawing.Color.Gainsboro
    Me.GeneralCtg.Location = New System.Drawing.Point(0, 28)
    Me.GeneralCtg.Name = "GeneralCtg"
    Me.GeneralCtg.Size = New System.Drawing.Size(482, 24)
    Me.GeneralCtg.TabIndex = 0
    Me.GeneralCtg.Tag = "0"
    Me.GeneralCtg.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General@]"
    '
    'GeneralCtg_CodeFld
    '
    Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer))
    Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(19, 87)
    Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
    Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
    Me.GeneralCtg_CodeFld.TabIndex = 2
    Me.GeneralCtg_CodeFld.Tag = "2"
    Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Code.Title@]"
    Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Code.Tooltip@]"
    Me.GeneralCtg_CodeFld.Value = ""
    '
    'GeneralCtg_NameFld
    '
    Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer))
    Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(19, 58)
    Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
    Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
    Me.GeneralCtg_NameFld.TabIndex = 1
    Me.GeneralCtg_NameFld.Tag = "1"
    Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Name.Title@]"
    Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.RepeaterReportElementPropertyGrid.General.Name.Tooltip@]"
    Me.GeneralCtg_NameFld.Value = ""
    '
    'LevelsCtg
    '
    Me.LevelsCtg.BackColor = System.Drawing.Color.Gainsboro
    Me.LevelsCtg.Location = New System.Drawing.Point(-3, 440)
    Me.LevelsCtg.Name = "LevelsCtg"
    Me.LevelsCtg.Size = New System.Drawing.Size(485, 25)
    Me.LevelsCtg.TabIndex = 9
    Me.LevelsCtg.Tag = "7"
    Me.LevelsCtg.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.Levels@]"
    '
    'LevelsCtg_LevelsEdt
    '
    Me.LevelsCtg_LevelsEdt.Location = New System.Drawing.Point(10, 471)
    Me.LevelsCtg_LevelsEdt.Name = "LevelsCtg_LevelsEdt"
    Me.LevelsCtg_LevelsEdt.Size = New System.Drawing.Size(472, 241)
    Me.LevelsCtg_LevelsEdt.TabIndex = 10
    '
    'SettingsCtg_NumberOfRepeatedItemsFld
    '
    Me.SettingsCtg_NumberOfRepeatedItemsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer), CType(CType(230,Byte),Integer))
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Location = New System.Drawing.Point(19, 411)
    Me.SettingsCtg_NumberOfRepeatedItemsFld.MaximumNumber = 100
    Me.SettingsCtg_NumberOfRepeatedItemsFld.MinimumNumber = 1
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Name = "SettingsCtg_NumberOfRepeatedItemsFld"
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Size = New System.Drawing.Size(472, 23)
    Me.SettingsCtg_NumberOfRepeatedItemsFld.TabIndex = 8
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Title = "[@Designer.Ui.RepeaterReportElementPropertyGrid.Settings.NumberOfRepeatedItems.Ti"& _ 
        "tle@]"
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Tooltip = "[@Designer.Ui.RepeaterReportElementPropertyGrid.Settings.NumberOfRepeatedItems.To"& _ 
        "oltip@]"
    Me.SettingsCtg_NumberOfRepeatedItemsFld.Value = 1
    '
    'RepeaterReportElementPropertyGrid
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.SettingsCtg_NumberOfRepeatedItemsFld)
    Me.Controls.Add(Me.LevelsCtg_LevelsEdt)
    Me.Controls.Add(Me.LevelsCtg)
    Me.Controls.Add(Me.SettingsCtg)
    Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
    Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
    Me.Controls.Add(Me.PreparationActionsCtg)
    Me.Controls.Add(Me.GeneralCtg_ConditionFld)
    Me.Controls.Add(Me.GeneralCtg)
    Me.Controls.Add(Me.GeneralCtg_CodeFld)
    Me.Controls.Add(Me.GeneralCtg_NameFld)
    Me.Name = "RepeaterReportElementPropertyGrid"
    Me.Size = New System.Drawing.Size(500, 716)
    Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
    Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
    Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
    Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
    Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
    Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
    Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
    Me.Controls.SetChildIndex(Me.SettingsCtg, 0)
    Me.Controls.SetChildIndex(Me.LevelsCtg, 0)
    Me.Controls.SetChildIndex(Me.LevelsCtg_LevelsEdt, 0)
    Me.Controls.SetChildIndex(Me.SettingsCtg_NumberOfRepeatedItemsFld, 0)
    Me.ResumeLayout(false)

End Sub
  Friend WithEvents SettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
  Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
  Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor
  Friend WithEvents PreparationActionsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
  Friend WithEvents GeneralCtg_ConditionFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
  Friend WithEvents GeneralCtg As QuabeTor.Designer.Ui.PropertyGridCategory
  Friend WithEvents GeneralCtg_CodeFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
  Friend WithEvents GeneralCtg_NameFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
  Friend WithEvents LevelsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
  Friend WithEvents LevelsCtg_LevelsEdt As QuabeTor.Designer.Ui.RepeaterReportElementLevelsPropertyGridEditor
  Friend WithEvents SettingsCtg_NumberOfRepeatedItemsFld As QuabeTor.Designer.Ui.NumberPropertyGridEditor
End Class
End Namespace
