Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExpressionReportElementPropertyGrid
    Inherits QuabeTor.Designer.Ui.PropertyGrid

    'Форма переопределяет dispose для очистки списка компонентов.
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

    'Является обязательной для конструктора форм Windows Forms
    Private components As System.ComponentModel.IContainer

    'Примечание: следующая процедура является обязательной для конструктора форм Windows Forms
    'Для ее изменения используйте конструктор форм Windows Form.  
    'Не изменяйте ее в редакторе исходного кода.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ContentCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg_ValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.SuspendLayout()
        '
        'ContentCtg
        '
        Me.ContentCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentCtg.Location = New System.Drawing.Point(-3, 379)
        Me.ContentCtg.Name = "ContentCtg"
        Me.ContentCtg.Size = New System.Drawing.Size(485, 25)
        Me.ContentCtg.TabIndex = 7
        Me.ContentCtg.Tag = "7"
        Me.ContentCtg.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.Content@]"
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(0, 349)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.PreparationActions.FailOnFilter" &
            "Exception.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.ExpressionReportElementPropertyGrid.PreparationActions.FailOnFilter" &
            "Exception.Tooltip@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = False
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
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.PreparationActions@]"
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(0, 116)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 3
        Me.GeneralCtg_ConditionFld.Tag = "3"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Condition.Tooltip@]"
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
        Me.GeneralCtg.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(19, 87)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Code.Tooltip@]"
        Me.GeneralCtg_CodeFld.Value = ""
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(19, 58)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 1
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ExpressionReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(13, 493)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSett" &
    "ingsFld"
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(472, 63)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.TabIndex = 10
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Tag = "10"
        '
        'ExclusionSettingsCtg
        '
        Me.ExclusionSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExclusionSettingsCtg.Location = New System.Drawing.Point(0, 462)
        Me.ExclusionSettingsCtg.Name = "ExclusionSettingsCtg"
        Me.ExclusionSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExclusionSettingsCtg.TabIndex = 9
        Me.ExclusionSettingsCtg.Tag = "9"
        Me.ExclusionSettingsCtg.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.ExclusionSettings@]"
        '
        'ContentCtg_ValueFld
        '
        Me.ContentCtg_ValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_ValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_ValueFld.Location = New System.Drawing.Point(10, 410)
        Me.ContentCtg_ValueFld.Name = "ContentCtg_ValueFld"
        Me.ContentCtg_ValueFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_ValueFld.TabIndex = 8
        Me.ContentCtg_ValueFld.Tag = "8"
        Me.ContentCtg_ValueFld.Title = "[@Designer.Ui.ExpressionReportElementPropertyGrid.Content.Value.Title@]"
        Me.ContentCtg_ValueFld.Tooltip = "[@Designer.Ui.ExpressionReportElementPropertyGrid.Content.Value.Tooltip@]"
        Me.ContentCtg_ValueFld.Value = Nothing
        '
        'ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(10, 552)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSet" &
    "tingsFld"
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.TabIndex = 16
        '
        'ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(10, 612)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusi" &
    "onSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.TabIndex = 25
        '
        'ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(13, 681)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 26
        '
        'ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(0, 750)
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 27
        Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld.Tag = "27"
        '
        'ExpressionReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ContentCtg_ValueFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg)
        Me.Controls.Add(Me.ContentCtg)
        Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Controls.Add(Me.GeneralCtg_CodeFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Name = "ExpressionReportElementPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 981)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_ValueFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ContentCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents GeneralCtg_CodeFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents GeneralCtg_NameFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents ContentCtg_ValueFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_XmlReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.XmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
End Class
End Namespace
