Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ChartReportElementPropertyGrid
    Inherits PropertyGrid

    'UserControl overrides dispose to clean up the component list.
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ContentCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg_DatasourceObjectFld = New QuabeTor.Designer.Ui.DatasourceObjectPropertyGridEditor()
        Me.ExclusionSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.CroppingCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.CroppingCtg_CroppingSettingsFld = New QuabeTor.Designer.Ui.GraphicCroppingSettingsPropertyGridEditor()
        Me.ContentCtg_QualityFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_ScaleFld = New QuabeTor.Designer.Ui.NumberPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ContentCtg_ShowTitleFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.TrueChartParametersCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.TrueChartParametersCtg_TrueChartParametersFld = New QuabeTor.Designer.Ui.TrueChartGraphicExtractionParametersPropertyGridEditor()
        Me.SuspendLayout()
        '
        'GeneralCtg_NameFld
        '
        Me.GeneralCtg_NameFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_NameFld.Location = New System.Drawing.Point(22, 63)
        Me.GeneralCtg_NameFld.Name = "GeneralCtg_NameFld"
        Me.GeneralCtg_NameFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_NameFld.TabIndex = 1
        Me.GeneralCtg_NameFld.Tag = "1"
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(22, 92)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Code.Tooltip@]"
        Me.GeneralCtg_CodeFld.Value = ""
        '
        'GeneralCtg
        '
        Me.GeneralCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.GeneralCtg.Location = New System.Drawing.Point(3, 33)
        Me.GeneralCtg.Name = "GeneralCtg"
        Me.GeneralCtg.Size = New System.Drawing.Size(482, 24)
        Me.GeneralCtg.TabIndex = 0
        Me.GeneralCtg.Tag = "0"
        Me.GeneralCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_ConditionFld
        '
        Me.GeneralCtg_ConditionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_ConditionFld.ExpressionType = Global.QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.GeneralCtg_ConditionFld.Location = New System.Drawing.Point(3, 121)
        Me.GeneralCtg_ConditionFld.Name = "GeneralCtg_ConditionFld"
        Me.GeneralCtg_ConditionFld.Size = New System.Drawing.Size(502, 24)
        Me.GeneralCtg_ConditionFld.TabIndex = 3
        Me.GeneralCtg_ConditionFld.Tag = "3"
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.General.Condition.Tooltip@]"
        Me.GeneralCtg_ConditionFld.Value = Nothing
        '
        'PreparationActionsCtg_PreparationActionsEdt
        '
        Me.PreparationActionsCtg_PreparationActionsEdt.Location = New System.Drawing.Point(13, 173)
        Me.PreparationActionsCtg_PreparationActionsEdt.Name = "PreparationActionsCtg_PreparationActionsEdt"
        Me.PreparationActionsCtg_PreparationActionsEdt.Size = New System.Drawing.Size(472, 175)
        Me.PreparationActionsCtg_PreparationActionsEdt.TabIndex = 5
        Me.PreparationActionsCtg_PreparationActionsEdt.Tag = "5"
        '
        'PreparationActionsCtg
        '
        Me.PreparationActionsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PreparationActionsCtg.Location = New System.Drawing.Point(13, 151)
        Me.PreparationActionsCtg.Name = "PreparationActionsCtg"
        Me.PreparationActionsCtg.Size = New System.Drawing.Size(305, 25)
        Me.PreparationActionsCtg.TabIndex = 4
        Me.PreparationActionsCtg.Tag = "4"
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.PreparationActions@]"
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(3, 354)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.PreparationActions.FailOnFilterExce" &
    "ption.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.PreparationActions.FailOnFilterExce" &
    "ption.Tooltip@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = False
        '
        'ContentCtg
        '
        Me.ContentCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentCtg.Location = New System.Drawing.Point(0, 384)
        Me.ContentCtg.Name = "ContentCtg"
        Me.ContentCtg.Size = New System.Drawing.Size(485, 25)
        Me.ContentCtg.TabIndex = 7
        Me.ContentCtg.Tag = "7"
        Me.ContentCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Content@]"
        '
        'ContentCtg_DatasourceObjectFld
        '
        Me.ContentCtg_DatasourceObjectFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_DatasourceObjectFld.Location = New System.Drawing.Point(3, 415)
        Me.ContentCtg_DatasourceObjectFld.Name = "ContentCtg_DatasourceObjectFld"
        Me.ContentCtg_DatasourceObjectFld.RequiredReportElementTypeName = ""
        Me.ContentCtg_DatasourceObjectFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_DatasourceObjectFld.TabIndex = 8
        Me.ContentCtg_DatasourceObjectFld.Tag = "8"
        Me.ContentCtg_DatasourceObjectFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.DatasourceObject.Title@]"
        Me.ContentCtg_DatasourceObjectFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.DatasourceObject.Tooltip@]"
        Me.ContentCtg_DatasourceObjectFld.Value = Nothing
        '
        'ExclusionSettingsCtg
        '
        Me.ExclusionSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExclusionSettingsCtg.Location = New System.Drawing.Point(9, 852)
        Me.ExclusionSettingsCtg.Name = "ExclusionSettingsCtg"
        Me.ExclusionSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExclusionSettingsCtg.TabIndex = 16
        Me.ExclusionSettingsCtg.Tag = "12"
        Me.ExclusionSettingsCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.ExclusionSettings@]"
        '
        'ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(22, 883)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSetti" &
    "ngsFld"
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(472, 63)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.TabIndex = 17
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Tag = "13"
        '
        'CroppingCtg
        '
        Me.CroppingCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.CroppingCtg.Location = New System.Drawing.Point(3, 683)
        Me.CroppingCtg.Name = "CroppingCtg"
        Me.CroppingCtg.Size = New System.Drawing.Size(485, 25)
        Me.CroppingCtg.TabIndex = 14
        Me.CroppingCtg.Tag = "10"
        Me.CroppingCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Cropping@]"
        '
        'CroppingCtg_CroppingSettingsFld
        '
        Me.CroppingCtg_CroppingSettingsFld.Location = New System.Drawing.Point(13, 714)
        Me.CroppingCtg_CroppingSettingsFld.Name = "CroppingCtg_CroppingSettingsFld"
        Me.CroppingCtg_CroppingSettingsFld.Size = New System.Drawing.Size(472, 61)
        Me.CroppingCtg_CroppingSettingsFld.TabIndex = 15
        Me.CroppingCtg_CroppingSettingsFld.Tag = "11"
        '
        'ContentCtg_QualityFld
        '
        Me.ContentCtg_QualityFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_QualityFld.Location = New System.Drawing.Point(13, 445)
        Me.ContentCtg_QualityFld.Name = "ContentCtg_QualityFld"
        Me.ContentCtg_QualityFld.Size = New System.Drawing.Size(460, 29)
        Me.ContentCtg_QualityFld.TabIndex = 9
        Me.ContentCtg_QualityFld.Tag = "9"
        Me.ContentCtg_QualityFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.Quality.Title@]"
        Me.ContentCtg_QualityFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.Quality.Tooltip@]"
        '
        'ContentCtg_ScaleFld
        '
        Me.ContentCtg_ScaleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_ScaleFld.Location = New System.Drawing.Point(13, 480)
        Me.ContentCtg_ScaleFld.MaximumNumber = 150
        Me.ContentCtg_ScaleFld.MinimumNumber = 30
        Me.ContentCtg_ScaleFld.Name = "ContentCtg_ScaleFld"
        Me.ContentCtg_ScaleFld.Size = New System.Drawing.Size(472, 23)
        Me.ContentCtg_ScaleFld.TabIndex = 10
        Me.ContentCtg_ScaleFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.Scale.Title@]"
        Me.ContentCtg_ScaleFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.Scale.Tooltip@]"
        Me.ContentCtg_ScaleFld.Value = 100
        '
        'ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(9, 952)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSett" &
    "ingsFld"
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.TabIndex = 18
        '
        'ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(9, 1021)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusi" &
    "onSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.TabIndex = 19
        '
        'ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(9, 1090)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 20
        '
        'ContentCtg_ShowTitleFld
        '
        Me.ContentCtg_ShowTitleFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_ShowTitleFld.Location = New System.Drawing.Point(3, 509)
        Me.ContentCtg_ShowTitleFld.Name = "ContentCtg_ShowTitleFld"
        Me.ContentCtg_ShowTitleFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_ShowTitleFld.TabIndex = 11
        Me.ContentCtg_ShowTitleFld.Tag = "6"
        Me.ContentCtg_ShowTitleFld.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.ShowTitle.Title@]"
        Me.ContentCtg_ShowTitleFld.Tooltip = "[@Designer.Ui.ChartReportElementPropertyGrid.Content.ShowTitle.Tooltip@]"
        Me.ContentCtg_ShowTitleFld.Value = False
        '
        'TrueChartParametersCtg
        '
        Me.TrueChartParametersCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.TrueChartParametersCtg.Location = New System.Drawing.Point(0, 539)
        Me.TrueChartParametersCtg.Name = "TrueChartParametersCtg"
        Me.TrueChartParametersCtg.Size = New System.Drawing.Size(485, 25)
        Me.TrueChartParametersCtg.TabIndex = 12
        Me.TrueChartParametersCtg.Tag = "10"
        Me.TrueChartParametersCtg.Title = "[@Designer.Ui.ChartReportElementPropertyGrid.TrueChartParameters@]"
        '
        'TrueChartParametersCtg_TrueChartParametersFld
        '
        Me.TrueChartParametersCtg_TrueChartParametersFld.Location = New System.Drawing.Point(3, 570)
        Me.TrueChartParametersCtg_TrueChartParametersFld.Name = "TrueChartParametersCtg_TrueChartParametersFld"
        Me.TrueChartParametersCtg_TrueChartParametersFld.Size = New System.Drawing.Size(502, 107)
        Me.TrueChartParametersCtg_TrueChartParametersFld.TabIndex = 13
        '
        'ChartReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TrueChartParametersCtg_TrueChartParametersFld)
        Me.Controls.Add(Me.TrueChartParametersCtg)
        Me.Controls.Add(Me.ContentCtg_ShowTitleFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ContentCtg_ScaleFld)
        Me.Controls.Add(Me.ContentCtg_QualityFld)
        Me.Controls.Add(Me.CroppingCtg_CroppingSettingsFld)
        Me.Controls.Add(Me.CroppingCtg)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg)
        Me.Controls.Add(Me.ContentCtg_DatasourceObjectFld)
        Me.Controls.Add(Me.ContentCtg)
        Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Controls.Add(Me.GeneralCtg_CodeFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Name = "ChartReportElementPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 1156)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_DatasourceObjectFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.CroppingCtg, 0)
        Me.Controls.SetChildIndex(Me.CroppingCtg_CroppingSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_QualityFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_ScaleFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_ShowTitleFld, 0)
        Me.Controls.SetChildIndex(Me.TrueChartParametersCtg, 0)
        Me.Controls.SetChildIndex(Me.TrueChartParametersCtg_TrueChartParametersFld, 0)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GeneralCtg_NameFld As TextPropertyGridEditor
    Friend WithEvents GeneralCtg_CodeFld As TextPropertyGridEditor
    Friend WithEvents GeneralCtg As PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As ExpressionPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As PropertyGridCategory
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As CheckboxPropertyGridEditor
    Friend WithEvents ContentCtg As PropertyGridCategory
    Friend WithEvents ContentCtg_DatasourceObjectFld As DatasourceObjectPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg As PropertyGridCategory
    Friend WithEvents ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld As MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents CroppingCtg As PropertyGridCategory
    Friend WithEvents CroppingCtg_CroppingSettingsFld As GraphicCroppingSettingsPropertyGridEditor
    Friend WithEvents ContentCtg_QualityFld As DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_ScaleFld As NumberPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld As MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld As MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld As HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ContentCtg_ShowTitleFld As CheckboxPropertyGridEditor
    Friend WithEvents TrueChartParametersCtg As PropertyGridCategory
    Friend WithEvents TrueChartParametersCtg_TrueChartParametersFld As TrueChartGraphicExtractionParametersPropertyGridEditor

End Class
End Namespace
