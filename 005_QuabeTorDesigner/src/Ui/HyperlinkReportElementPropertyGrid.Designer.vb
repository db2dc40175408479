Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HyperlinkReportElementPropertyGrid
    Inherits PropertyGrid

    'UserControl overrides dispose to clean up the component list.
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
        Me.ContentCtg = New PropertyGridCategory()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New CheckboxPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New ExpressionPropertyGridEditor()
        Me.GeneralCtg = New PropertyGridCategory()
        Me.GeneralCtg_CodeFld = New TextPropertyGridEditor()
        Me.GeneralCtg_NameFld = New TextPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld = New MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg = New PropertyGridCategory()
        Me.ContentCtg_UrlFld = New ExpressionPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld = New MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld = New MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld = New HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ContentCtg_TextFld = New ExpressionPropertyGridEditor()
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
        Me.ContentCtg.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.Content@]"
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(0, 349)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.PreparationActions.FailOnFilterE" &
    "xception.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.PreparationActions.FailOnFilterE" &
    "xception.Tooltip@]"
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
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.PreparationActions@]"
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.[DefaultDynamic]
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(0, 116)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 3
        Me.GeneralCtg_ConditionFld.Tag = "3"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Condition.Tooltip@]"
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
        Me.GeneralCtg.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(19, 87)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Code.Tooltip@]"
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
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(13, 561)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSetti" &
    "ngsFld"
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(472, 63)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.TabIndex = 11
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Tag = "10"
        '
        'ExclusionSettingsCtg
        '
        Me.ExclusionSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExclusionSettingsCtg.Location = New System.Drawing.Point(0, 530)
        Me.ExclusionSettingsCtg.Name = "ExclusionSettingsCtg"
        Me.ExclusionSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExclusionSettingsCtg.TabIndex = 10
        Me.ExclusionSettingsCtg.Tag = "9"
        Me.ExclusionSettingsCtg.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.ExclusionSettings@]"
        '
        'ContentCtg_UrlFld
        '
        Me.ContentCtg_UrlFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_UrlFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.[DefaultDynamic]
        Me.ContentCtg_UrlFld.Location = New System.Drawing.Point(10, 410)
        Me.ContentCtg_UrlFld.Name = "ContentCtg_UrlFld"
        Me.ContentCtg_UrlFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_UrlFld.TabIndex = 8
        Me.ContentCtg_UrlFld.Tag = "8"
        Me.ContentCtg_UrlFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.Content.Url.Title@]"
        Me.ContentCtg_UrlFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.Content.Url.Tooltip@]"
        Me.ContentCtg_UrlFld.Value = Nothing
        '
        'ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(10, 620)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSett" &
    "ingsFld"
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.TabIndex = 12
        '
        'ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(10, 680)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusio" &
    "nSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.TabIndex = 13
        '
        'ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(13, 749)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 14
        '
        'ContentCtg_TextFld
        '
        Me.ContentCtg_TextFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_TextFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.[DefaultDynamic]
        Me.ContentCtg_TextFld.Location = New System.Drawing.Point(10, 440)
        Me.ContentCtg_TextFld.Name = "ContentCtg_TextFld"
        Me.ContentCtg_TextFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_TextFld.TabIndex = 9
        Me.ContentCtg_TextFld.Tag = "8"
        Me.ContentCtg_TextFld.Title = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.Content.Text.Title@]"
        Me.ContentCtg_TextFld.Tooltip = "[@Designer.Ui.HyperlinkReportElementPropertyGrid.Content.Text.Tooltip@]"
        Me.ContentCtg_TextFld.Value = Nothing
        '
        'HyperlinkReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ContentCtg_TextFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ContentCtg_UrlFld)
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
        Me.Name = "HyperlinkReportElementPropertyGrid"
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
        Me.Controls.SetChildIndex(Me.ContentCtg_UrlFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_TextFld, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ContentCtg As PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As CheckboxPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_CodeFld As TextPropertyGridEditor
    Friend WithEvents GeneralCtg_NameFld As TextPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld As MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg As PropertyGridCategory
    Friend WithEvents ContentCtg_UrlFld As ExpressionPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld As MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld As MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld As HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ContentCtg_TextFld As ExpressionPropertyGridEditor
End Class
End Namespace
