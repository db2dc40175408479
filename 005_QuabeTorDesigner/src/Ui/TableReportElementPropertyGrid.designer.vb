Namespace Ui
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TableReportElementPropertyGrid
    Inherits PropertyGrid

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PreparationActionsCtg_FailOnFilterExceptionFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.PreparationActionsCtg_PreparationActionsEdt = New QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor()
        Me.PreparationActionsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_ConditionFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.GeneralCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.GeneralCtg_CodeFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.GeneralCtg_NameFld = New QuabeTor.Designer.Ui.TextPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ContentCtg_DatasourceObjectFld = New QuabeTor.Designer.Ui.DatasourceObjectPropertyGridEditor()
        Me.ContentCtg_IncludeHeadersFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ContentCtg_IncludeTotalsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ColumnsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ColumnsCtg_ColumnSelectorFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ColumnsCtg_ColumnNumbersFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ColumnsCtg_ColumnWidthTypeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ColumnsCtg_ColumnWidthFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.PivotSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.PivotSettingsCtg_PivotSettingsFld = New QuabeTor.Designer.Ui.DataTablePivotSettingsPropertyGridEditor()
        Me.ExportSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld = New QuabeTor.Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld = New QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor()
        Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld = New QuabeTor.Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor()
        Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld = New QuabeTor.Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor()
        Me.CellSettingsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.RowsCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.RowsCtg_RowHeightTypeFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.RowsCtg_RowHeightFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.TrueChartParametersCtg = New QuabeTor.Designer.Ui.PropertyGridCategory()
        Me.TrueChartParametersCtg_TrueChartParametersFld = New QuabeTor.Designer.Ui.TrueChartDataTableExtractionParametersPropertyGridEditor()
        Me.ContentCtg_SourceFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_SqlQueryDatasourceFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_SqlQueryFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.CellSettingsCtg_SettingsEdt = New QuabeTor.Designer.Ui.TableReportElementDataTableCellSettingsPropertyGridEditor()
        Me.ContentCtg_NullValueFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ContentCtg_TransposeFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ContentCtg_IncludeDataRowsFld = New QuabeTor.Designer.Ui.CheckboxPropertyGridEditor()
        Me.ContentCtg_PostProcessorFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld = New QuabeTor.Designer.Ui.DropDownPropertyGridEditor()
        Me.ContentCtg_DaxOrDmvQueryFld = New QuabeTor.Designer.Ui.ExpressionPropertyGridEditor()
        Me.SuspendLayout()
        '
        'PreparationActionsCtg_FailOnFilterExceptionFld
        '
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Location = New System.Drawing.Point(0, 349)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Name = "PreparationActionsCtg_FailOnFilterExceptionFld"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Size = New System.Drawing.Size(502, 24)
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.TabIndex = 6
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tag = "6"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.PreparationActions.FailOnFilterExcept" & _
    "ion.Title@]"
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.PreparationActions.FailOnFilterExcept" & _
    "ion.Tooltip@]"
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
        Me.PreparationActionsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.PreparationActions@]"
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
        Me.GeneralCtg_ConditionFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.General.Condition.Title@]"
        Me.GeneralCtg_ConditionFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.General.Condition.Tooltip@]"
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
        Me.GeneralCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.General@]"
        '
        'GeneralCtg_CodeFld
        '
        Me.GeneralCtg_CodeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.GeneralCtg_CodeFld.Location = New System.Drawing.Point(19, 87)
        Me.GeneralCtg_CodeFld.Name = "GeneralCtg_CodeFld"
        Me.GeneralCtg_CodeFld.Size = New System.Drawing.Size(472, 23)
        Me.GeneralCtg_CodeFld.TabIndex = 2
        Me.GeneralCtg_CodeFld.Tag = "2"
        Me.GeneralCtg_CodeFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.General.Code.Title@]"
        Me.GeneralCtg_CodeFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.General.Code.Tooltip@]"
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
        Me.GeneralCtg_NameFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.General.Name.Title@]"
        Me.GeneralCtg_NameFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.General.Name.Tooltip@]"
        Me.GeneralCtg_NameFld.Value = ""
        '
        'ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(14, 2118)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSetti" & _
    "ngsFld"
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(472, 63)
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.TabIndex = 39
        Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Tag = "12"
        '
        'ExclusionSettingsCtg
        '
        Me.ExclusionSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExclusionSettingsCtg.Location = New System.Drawing.Point(1, 2087)
        Me.ExclusionSettingsCtg.Name = "ExclusionSettingsCtg"
        Me.ExclusionSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExclusionSettingsCtg.TabIndex = 38
        Me.ExclusionSettingsCtg.Tag = "11"
        Me.ExclusionSettingsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.ExclusionSettings@]"
        '
        'ContentCtg
        '
        Me.ContentCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ContentCtg.Location = New System.Drawing.Point(6, 393)
        Me.ContentCtg.Name = "ContentCtg"
        Me.ContentCtg.Size = New System.Drawing.Size(485, 25)
        Me.ContentCtg.TabIndex = 7
        Me.ContentCtg.Tag = "7"
        Me.ContentCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content@]"
        '
        'ContentCtg_DatasourceObjectFld
        '
        Me.ContentCtg_DatasourceObjectFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_DatasourceObjectFld.Location = New System.Drawing.Point(7, 629)
        Me.ContentCtg_DatasourceObjectFld.Name = "ContentCtg_DatasourceObjectFld"
        Me.ContentCtg_DatasourceObjectFld.RequiredReportElementTypeName = "TableReportElement"
        Me.ContentCtg_DatasourceObjectFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_DatasourceObjectFld.TabIndex = 13
        Me.ContentCtg_DatasourceObjectFld.Tag = "8"
        Me.ContentCtg_DatasourceObjectFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.DatasourceObject.Title@]"
        Me.ContentCtg_DatasourceObjectFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.DatasourceObject.Tooltip@]"
        Me.ContentCtg_DatasourceObjectFld.Value = Nothing
        '
        'ContentCtg_IncludeHeadersFld
        '
        Me.ContentCtg_IncludeHeadersFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_IncludeHeadersFld.Location = New System.Drawing.Point(8, 703)
        Me.ContentCtg_IncludeHeadersFld.Name = "ContentCtg_IncludeHeadersFld"
        Me.ContentCtg_IncludeHeadersFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_IncludeHeadersFld.TabIndex = 15
        Me.ContentCtg_IncludeHeadersFld.Tag = "9"
        Me.ContentCtg_IncludeHeadersFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeHeader.Title@]"
        Me.ContentCtg_IncludeHeadersFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeHeader.Tooltip@]"
        Me.ContentCtg_IncludeHeadersFld.Value = False
        '
        'ContentCtg_IncludeTotalsFld
        '
        Me.ContentCtg_IncludeTotalsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_IncludeTotalsFld.Location = New System.Drawing.Point(11, 733)
        Me.ContentCtg_IncludeTotalsFld.Name = "ContentCtg_IncludeTotalsFld"
        Me.ContentCtg_IncludeTotalsFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_IncludeTotalsFld.TabIndex = 16
        Me.ContentCtg_IncludeTotalsFld.Tag = "10"
        Me.ContentCtg_IncludeTotalsFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeTotals.Title@]"
        Me.ContentCtg_IncludeTotalsFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeTotals.Tooltip@]"
        Me.ContentCtg_IncludeTotalsFld.Value = False
        '
        'ColumnsCtg
        '
        Me.ColumnsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ColumnsCtg.Location = New System.Drawing.Point(6, 950)
        Me.ColumnsCtg.Name = "ColumnsCtg"
        Me.ColumnsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ColumnsCtg.TabIndex = 22
        Me.ColumnsCtg.Tag = "7"
        Me.ColumnsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Columns@]"
        '
        'ColumnsCtg_ColumnSelectorFld
        '
        Me.ColumnsCtg_ColumnSelectorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ColumnsCtg_ColumnSelectorFld.Location = New System.Drawing.Point(6, 981)
        Me.ColumnsCtg_ColumnSelectorFld.Name = "ColumnsCtg_ColumnSelectorFld"
        Me.ColumnsCtg_ColumnSelectorFld.Size = New System.Drawing.Size(460, 23)
        Me.ColumnsCtg_ColumnSelectorFld.TabIndex = 23
        Me.ColumnsCtg_ColumnSelectorFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnSelector.Title@]"
        Me.ColumnsCtg_ColumnSelectorFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnSelector.Tooltip@]"
        '
        'ColumnsCtg_ColumnNumbersFld
        '
        Me.ColumnsCtg_ColumnNumbersFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ColumnsCtg_ColumnNumbersFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DataTableColumnSelector
        Me.ColumnsCtg_ColumnNumbersFld.Location = New System.Drawing.Point(6, 1010)
        Me.ColumnsCtg_ColumnNumbersFld.Name = "ColumnsCtg_ColumnNumbersFld"
        Me.ColumnsCtg_ColumnNumbersFld.Size = New System.Drawing.Size(502, 24)
        Me.ColumnsCtg_ColumnNumbersFld.TabIndex = 24
        Me.ColumnsCtg_ColumnNumbersFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnNumbers.Title@]"
        Me.ColumnsCtg_ColumnNumbersFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnNumbers.Tooltip@]"
        Me.ColumnsCtg_ColumnNumbersFld.Value = Nothing
        '
        'ColumnsCtg_ColumnWidthTypeFld
        '
        Me.ColumnsCtg_ColumnWidthTypeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ColumnsCtg_ColumnWidthTypeFld.Location = New System.Drawing.Point(19, 1040)
        Me.ColumnsCtg_ColumnWidthTypeFld.Name = "ColumnsCtg_ColumnWidthTypeFld"
        Me.ColumnsCtg_ColumnWidthTypeFld.Size = New System.Drawing.Size(460, 23)
        Me.ColumnsCtg_ColumnWidthTypeFld.TabIndex = 25
        Me.ColumnsCtg_ColumnWidthTypeFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnWidthType.Title@]"
        Me.ColumnsCtg_ColumnWidthTypeFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnWidthType.Tooltip@]"
        '
        'ColumnsCtg_ColumnWidthFld
        '
        Me.ColumnsCtg_ColumnWidthFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ColumnsCtg_ColumnWidthFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DataTableColumnWidth
        Me.ColumnsCtg_ColumnWidthFld.Location = New System.Drawing.Point(6, 1069)
        Me.ColumnsCtg_ColumnWidthFld.Name = "ColumnsCtg_ColumnWidthFld"
        Me.ColumnsCtg_ColumnWidthFld.Size = New System.Drawing.Size(502, 24)
        Me.ColumnsCtg_ColumnWidthFld.TabIndex = 26
        Me.ColumnsCtg_ColumnWidthFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnWidth.Title@]"
        Me.ColumnsCtg_ColumnWidthFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Columns.ColumnWidth.Tooltip@]"
        Me.ColumnsCtg_ColumnWidthFld.Value = Nothing
        '
        'PivotSettingsCtg
        '
        Me.PivotSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.PivotSettingsCtg.Location = New System.Drawing.Point(3, 1534)
        Me.PivotSettingsCtg.Name = "PivotSettingsCtg"
        Me.PivotSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.PivotSettingsCtg.TabIndex = 32
        Me.PivotSettingsCtg.Tag = "7"
        Me.PivotSettingsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.PivotSettings@]"
        '
        'PivotSettingsCtg_PivotSettingsFld
        '
        Me.PivotSettingsCtg_PivotSettingsFld.Location = New System.Drawing.Point(7, 1565)
        Me.PivotSettingsCtg_PivotSettingsFld.Name = "PivotSettingsCtg_PivotSettingsFld"
        Me.PivotSettingsCtg_PivotSettingsFld.Size = New System.Drawing.Size(481, 273)
        Me.PivotSettingsCtg_PivotSettingsFld.TabIndex = 33
        '
        'ExportSettingsCtg
        '
        Me.ExportSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.ExportSettingsCtg.Location = New System.Drawing.Point(0, 1850)
        Me.ExportSettingsCtg.Name = "ExportSettingsCtg"
        Me.ExportSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.ExportSettingsCtg.TabIndex = 34
        Me.ExportSettingsCtg.Tag = ""
        Me.ExportSettingsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.ExportSettings@]"
        '
        'ExportSettingsCtg_MicrosoftWordExportSettingsFld
        '
        Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld.Location = New System.Drawing.Point(-3, 1881)
        Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld.Name = "ExportSettingsCtg_MicrosoftWordExportSettingsFld"
        Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld.Size = New System.Drawing.Size(502, 41)
        Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld.TabIndex = 35
        '
        'ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(5, 2187)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementE" & _
    "xclusionSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.TabIndex = 40
        '
        'ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(5, 2256)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationRep" & _
    "ortElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.TabIndex = 41
        '
        'ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld
        '
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Location = New System.Drawing.Point(5, 2325)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Name = "ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld"
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Size = New System.Drawing.Size(502, 63)
        Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.TabIndex = 42
        '
        'ExportSettingsCtg_MicrosoftExcelExportSettingsFld
        '
        Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Location = New System.Drawing.Point(0, 1928)
        Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Name = "ExportSettingsCtg_MicrosoftExcelExportSettingsFld"
        Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld.Size = New System.Drawing.Size(485, 65)
        Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld.TabIndex = 36
        '
        'ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld
        '
        Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Location = New System.Drawing.Point(7, 1999)
        Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Name = "ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld"
        Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.Size = New System.Drawing.Size(478, 74)
        Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld.TabIndex = 37
        '
        'CellSettingsCtg
        '
        Me.CellSettingsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.CellSettingsCtg.Location = New System.Drawing.Point(3, 1221)
        Me.CellSettingsCtg.Name = "CellSettingsCtg"
        Me.CellSettingsCtg.Size = New System.Drawing.Size(485, 25)
        Me.CellSettingsCtg.TabIndex = 30
        Me.CellSettingsCtg.Tag = "11"
        Me.CellSettingsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.CellSettings@]"
        '
        'RowsCtg
        '
        Me.RowsCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.RowsCtg.Location = New System.Drawing.Point(2, 1130)
        Me.RowsCtg.Name = "RowsCtg"
        Me.RowsCtg.Size = New System.Drawing.Size(485, 25)
        Me.RowsCtg.TabIndex = 27
        Me.RowsCtg.Tag = "7"
        Me.RowsCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Rows@]"
        '
        'RowsCtg_RowHeightTypeFld
        '
        Me.RowsCtg_RowHeightTypeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.RowsCtg_RowHeightTypeFld.Location = New System.Drawing.Point(20, 1159)
        Me.RowsCtg_RowHeightTypeFld.Name = "RowsCtg_RowHeightTypeFld"
        Me.RowsCtg_RowHeightTypeFld.Size = New System.Drawing.Size(460, 23)
        Me.RowsCtg_RowHeightTypeFld.TabIndex = 28
        Me.RowsCtg_RowHeightTypeFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Rows.RowHeightType.Title@]"
        Me.RowsCtg_RowHeightTypeFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Rows.RowHeightType.Tooltip@]"
        '
        'RowsCtg_RowHeightFld
        '
        Me.RowsCtg_RowHeightFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.RowsCtg_RowHeightFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DataTableRowHeight
        Me.RowsCtg_RowHeightFld.Location = New System.Drawing.Point(2, 1187)
        Me.RowsCtg_RowHeightFld.Name = "RowsCtg_RowHeightFld"
        Me.RowsCtg_RowHeightFld.Size = New System.Drawing.Size(502, 24)
        Me.RowsCtg_RowHeightFld.TabIndex = 29
        Me.RowsCtg_RowHeightFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Rows.RowHeight.Title@]"
        Me.RowsCtg_RowHeightFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Rows.RowHeight.Tooltip@]"
        Me.RowsCtg_RowHeightFld.Value = Nothing
        '
        'TrueChartParametersCtg
        '
        Me.TrueChartParametersCtg.BackColor = System.Drawing.Color.Gainsboro
        Me.TrueChartParametersCtg.Location = New System.Drawing.Point(2, 866)
        Me.TrueChartParametersCtg.Name = "TrueChartParametersCtg"
        Me.TrueChartParametersCtg.Size = New System.Drawing.Size(485, 25)
        Me.TrueChartParametersCtg.TabIndex = 20
        Me.TrueChartParametersCtg.Tag = "7"
        Me.TrueChartParametersCtg.Title = "[@Designer.Ui.TableReportElementPropertyGrid.TrueChartParameters@]"
        '
        'TrueChartParametersCtg_TrueChartParametersFld
        '
        Me.TrueChartParametersCtg_TrueChartParametersFld.Location = New System.Drawing.Point(4, 897)
        Me.TrueChartParametersCtg_TrueChartParametersFld.Name = "TrueChartParametersCtg_TrueChartParametersFld"
        Me.TrueChartParametersCtg_TrueChartParametersFld.Size = New System.Drawing.Size(502, 50)
        Me.TrueChartParametersCtg_TrueChartParametersFld.TabIndex = 21
        '
        'ContentCtg_SourceFld
        '
        Me.ContentCtg_SourceFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_SourceFld.Location = New System.Drawing.Point(15, 424)
        Me.ContentCtg_SourceFld.Name = "ContentCtg_SourceFld"
        Me.ContentCtg_SourceFld.Size = New System.Drawing.Size(460, 23)
        Me.ContentCtg_SourceFld.TabIndex = 8
        Me.ContentCtg_SourceFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.Source.Title@]"
        Me.ContentCtg_SourceFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.Source.Tooltip@]"
        '
        'ContentCtg_SqlQueryDatasourceFld
        '
        Me.ContentCtg_SqlQueryDatasourceFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_SqlQueryDatasourceFld.Location = New System.Drawing.Point(13, 453)
        Me.ContentCtg_SqlQueryDatasourceFld.Name = "ContentCtg_SqlQueryDatasourceFld"
        Me.ContentCtg_SqlQueryDatasourceFld.Size = New System.Drawing.Size(460, 23)
        Me.ContentCtg_SqlQueryDatasourceFld.TabIndex = 9
        Me.ContentCtg_SqlQueryDatasourceFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQueryDatasource.Title@]"
        Me.ContentCtg_SqlQueryDatasourceFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQueryDatasource.Tooltip@]"
        '
        'ContentCtg_SqlQueryFld
        '
        Me.ContentCtg_SqlQueryFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_SqlQueryFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_SqlQueryFld.Location = New System.Drawing.Point(3, 482)
        Me.ContentCtg_SqlQueryFld.Name = "ContentCtg_SqlQueryFld"
        Me.ContentCtg_SqlQueryFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_SqlQueryFld.TabIndex = 10
        Me.ContentCtg_SqlQueryFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQuery.Title@]"
        Me.ContentCtg_SqlQueryFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQuery.Tooltip@]"
        Me.ContentCtg_SqlQueryFld.Value = Nothing
        '
        'CellSettingsCtg_SettingsEdt
        '
        Me.CellSettingsCtg_SettingsEdt.Location = New System.Drawing.Point(3, 1252)
        Me.CellSettingsCtg_SettingsEdt.Name = "CellSettingsCtg_SettingsEdt"
        Me.CellSettingsCtg_SettingsEdt.Size = New System.Drawing.Size(502, 241)
        Me.CellSettingsCtg_SettingsEdt.TabIndex = 31
        '
        'ContentCtg_NullValueFld
        '
        Me.ContentCtg_NullValueFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_NullValueFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_NullValueFld.Location = New System.Drawing.Point(3, 806)
        Me.ContentCtg_NullValueFld.Name = "ContentCtg_NullValueFld"
        Me.ContentCtg_NullValueFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_NullValueFld.TabIndex = 18
        Me.ContentCtg_NullValueFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.NullValue.Title@]"
        Me.ContentCtg_NullValueFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.NullValue.Tooltip@]"
        Me.ContentCtg_NullValueFld.Value = Nothing
        '
        'ContentCtg_TransposeFld
        '
        Me.ContentCtg_TransposeFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_TransposeFld.Location = New System.Drawing.Point(3, 836)
        Me.ContentCtg_TransposeFld.Name = "ContentCtg_TransposeFld"
        Me.ContentCtg_TransposeFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_TransposeFld.TabIndex = 19
        Me.ContentCtg_TransposeFld.Tag = "10"
        Me.ContentCtg_TransposeFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.Transpose.Title@]"
        Me.ContentCtg_TransposeFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.Transpose.Tooltip@]"
        Me.ContentCtg_TransposeFld.Value = False
        '
        'ContentCtg_IncludeDataRowsFld
        '
        Me.ContentCtg_IncludeDataRowsFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_IncludeDataRowsFld.Location = New System.Drawing.Point(8, 763)
        Me.ContentCtg_IncludeDataRowsFld.Name = "ContentCtg_IncludeDataRowsFld"
        Me.ContentCtg_IncludeDataRowsFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_IncludeDataRowsFld.TabIndex = 17
        Me.ContentCtg_IncludeDataRowsFld.Tag = "10"
        Me.ContentCtg_IncludeDataRowsFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeDataRows.Title@]"
        Me.ContentCtg_IncludeDataRowsFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.IncludeDataRows.Tooltip@]"
        Me.ContentCtg_IncludeDataRowsFld.Value = False
        '
        'ContentCtg_PostProcessorFld
        '
        Me.ContentCtg_PostProcessorFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_PostProcessorFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DataTablePostProcessor
        Me.ContentCtg_PostProcessorFld.Location = New System.Drawing.Point(3, 659)
        Me.ContentCtg_PostProcessorFld.Name = "ContentCtg_PostProcessorFld"
        Me.ContentCtg_PostProcessorFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_PostProcessorFld.TabIndex = 14
        Me.ContentCtg_PostProcessorFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.PostProcessor.Title@]"
        Me.ContentCtg_PostProcessorFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.PostProcessor.Tooltip@]"
        Me.ContentCtg_PostProcessorFld.Value = Nothing
        '
        'ContentCtg_DaxOrDmvQueryDatasourceFld
        '
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.Location = New System.Drawing.Point(13, 512)
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.Name = "ContentCtg_DaxOrDmvQueryDatasourceFld"
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.Size = New System.Drawing.Size(460, 23)
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.TabIndex = 11
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQueryDatasource.Title@]"
        Me.ContentCtg_DaxOrDmvQueryDatasourceFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQueryDatasource.Tooltip@]"
        '
        'ContentCtg_DaxOrDmvQueryFld
        '
        Me.ContentCtg_DaxOrDmvQueryFld.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.ContentCtg_DaxOrDmvQueryFld.ExpressionType = QuabeTor.Designer.Data.ExpressionType.DefaultDynamic
        Me.ContentCtg_DaxOrDmvQueryFld.Location = New System.Drawing.Point(5, 541)
        Me.ContentCtg_DaxOrDmvQueryFld.Name = "ContentCtg_DaxOrDmvQueryFld"
        Me.ContentCtg_DaxOrDmvQueryFld.Size = New System.Drawing.Size(502, 24)
        Me.ContentCtg_DaxOrDmvQueryFld.TabIndex = 12
        Me.ContentCtg_DaxOrDmvQueryFld.Title = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQuery.Title@]"
        Me.ContentCtg_DaxOrDmvQueryFld.Tooltip = "[@Designer.Ui.TableReportElementPropertyGrid.Content.SqlQuery.Tooltip@]"
        Me.ContentCtg_DaxOrDmvQueryFld.Value = Nothing
        '
        'TableReportElementPropertyGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ContentCtg_DaxOrDmvQueryFld)
        Me.Controls.Add(Me.ContentCtg_DaxOrDmvQueryDatasourceFld)
        Me.Controls.Add(Me.ContentCtg_PostProcessorFld)
        Me.Controls.Add(Me.ContentCtg_IncludeDataRowsFld)
        Me.Controls.Add(Me.ContentCtg_TransposeFld)
        Me.Controls.Add(Me.ContentCtg_NullValueFld)
        Me.Controls.Add(Me.CellSettingsCtg_SettingsEdt)
        Me.Controls.Add(Me.ContentCtg_SqlQueryFld)
        Me.Controls.Add(Me.ContentCtg_SqlQueryDatasourceFld)
        Me.Controls.Add(Me.ContentCtg_SourceFld)
        Me.Controls.Add(Me.TrueChartParametersCtg_TrueChartParametersFld)
        Me.Controls.Add(Me.TrueChartParametersCtg)
        Me.Controls.Add(Me.RowsCtg_RowHeightFld)
        Me.Controls.Add(Me.RowsCtg_RowHeightTypeFld)
        Me.Controls.Add(Me.RowsCtg)
        Me.Controls.Add(Me.CellSettingsCtg)
        Me.Controls.Add(Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld)
        Me.Controls.Add(Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld)
        Me.Controls.Add(Me.ExportSettingsCtg)
        Me.Controls.Add(Me.PivotSettingsCtg_PivotSettingsFld)
        Me.Controls.Add(Me.PivotSettingsCtg)
        Me.Controls.Add(Me.ColumnsCtg_ColumnWidthFld)
        Me.Controls.Add(Me.ColumnsCtg_ColumnWidthTypeFld)
        Me.Controls.Add(Me.ColumnsCtg_ColumnNumbersFld)
        Me.Controls.Add(Me.ColumnsCtg_ColumnSelectorFld)
        Me.Controls.Add(Me.ColumnsCtg)
        Me.Controls.Add(Me.ContentCtg_IncludeTotalsFld)
        Me.Controls.Add(Me.ContentCtg_IncludeHeadersFld)
        Me.Controls.Add(Me.ContentCtg_DatasourceObjectFld)
        Me.Controls.Add(Me.ContentCtg)
        Me.Controls.Add(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld)
        Me.Controls.Add(Me.ExclusionSettingsCtg)
        Me.Controls.Add(Me.PreparationActionsCtg_FailOnFilterExceptionFld)
        Me.Controls.Add(Me.PreparationActionsCtg_PreparationActionsEdt)
        Me.Controls.Add(Me.PreparationActionsCtg)
        Me.Controls.Add(Me.GeneralCtg_ConditionFld)
        Me.Controls.Add(Me.GeneralCtg)
        Me.Controls.Add(Me.GeneralCtg_CodeFld)
        Me.Controls.Add(Me.GeneralCtg_NameFld)
        Me.Name = "TableReportElementPropertyGrid"
        Me.Size = New System.Drawing.Size(500, 2545)
        Me.Controls.SetChildIndex(Me.GeneralCtg_NameFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_CodeFld, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg, 0)
        Me.Controls.SetChildIndex(Me.GeneralCtg_ConditionFld, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_PreparationActionsEdt, 0)
        Me.Controls.SetChildIndex(Me.PreparationActionsCtg_FailOnFilterExceptionFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_DatasourceObjectFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_IncludeHeadersFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_IncludeTotalsFld, 0)
        Me.Controls.SetChildIndex(Me.ColumnsCtg, 0)
        Me.Controls.SetChildIndex(Me.ColumnsCtg_ColumnSelectorFld, 0)
        Me.Controls.SetChildIndex(Me.ColumnsCtg_ColumnNumbersFld, 0)
        Me.Controls.SetChildIndex(Me.ColumnsCtg_ColumnWidthTypeFld, 0)
        Me.Controls.SetChildIndex(Me.ColumnsCtg_ColumnWidthFld, 0)
        Me.Controls.SetChildIndex(Me.PivotSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.PivotSettingsCtg_PivotSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExportSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.ExportSettingsCtg_MicrosoftWordExportSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExportSettingsCtg_MicrosoftExcelExportSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld, 0)
        Me.Controls.SetChildIndex(Me.CellSettingsCtg, 0)
        Me.Controls.SetChildIndex(Me.RowsCtg, 0)
        Me.Controls.SetChildIndex(Me.RowsCtg_RowHeightTypeFld, 0)
        Me.Controls.SetChildIndex(Me.RowsCtg_RowHeightFld, 0)
        Me.Controls.SetChildIndex(Me.TrueChartParametersCtg, 0)
        Me.Controls.SetChildIndex(Me.TrueChartParametersCtg_TrueChartParametersFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_SourceFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_SqlQueryDatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_SqlQueryFld, 0)
        Me.Controls.SetChildIndex(Me.CellSettingsCtg_SettingsEdt, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_NullValueFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_TransposeFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_IncludeDataRowsFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_PostProcessorFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_DaxOrDmvQueryDatasourceFld, 0)
        Me.Controls.SetChildIndex(Me.ContentCtg_DaxOrDmvQueryFld, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PreparationActionsCtg_FailOnFilterExceptionFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents PreparationActionsCtg_PreparationActionsEdt As QuabeTor.Designer.Ui.PreparationActionsPropertyGridEditor
    Friend WithEvents PreparationActionsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents GeneralCtg_ConditionFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents GeneralCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents GeneralCtg_CodeFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents GeneralCtg_NameFld As QuabeTor.Designer.Ui.TextPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents ContentCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents ContentCtg_DatasourceObjectFld As QuabeTor.Designer.Ui.DatasourceObjectPropertyGridEditor
    Friend WithEvents ContentCtg_IncludeHeadersFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents ContentCtg_IncludeTotalsFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents ColumnsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents ColumnsCtg_ColumnSelectorFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents ColumnsCtg_ColumnNumbersFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents ColumnsCtg_ColumnWidthTypeFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents ColumnsCtg_ColumnWidthFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents PivotSettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents PivotSettingsCtg_PivotSettingsFld As QuabeTor.Designer.Ui.DataTablePivotSettingsPropertyGridEditor
    Friend WithEvents ExportSettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents ExportSettingsCtg_MicrosoftWordExportSettingsFld As QuabeTor.Designer.Ui.MicrosoftWordDataTableExportSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftExcelReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld As QuabeTor.Designer.Ui.HtmlReportVisualizationReportElementExclusionSettingsPropertyGridEditor
    Friend WithEvents ExportSettingsCtg_MicrosoftExcelExportSettingsFld As QuabeTor.Designer.Ui.MicrosoftExcelDataTableExportSettingsPropertyGridEditor
    Friend WithEvents ExportSettingsCtg_MicrosoftPowerPointExportSettingsFld As QuabeTor.Designer.Ui.MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor
    Friend WithEvents CellSettingsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents RowsCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents RowsCtg_RowHeightTypeFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents RowsCtg_RowHeightFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents TrueChartParametersCtg As QuabeTor.Designer.Ui.PropertyGridCategory
    Friend WithEvents TrueChartParametersCtg_TrueChartParametersFld As QuabeTor.Designer.Ui.TrueChartDataTableExtractionParametersPropertyGridEditor
    Friend WithEvents ContentCtg_SourceFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_SqlQueryDatasourceFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_SqlQueryFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents CellSettingsCtg_SettingsEdt As QuabeTor.Designer.Ui.TableReportElementDataTableCellSettingsPropertyGridEditor
    Friend WithEvents ContentCtg_NullValueFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents ContentCtg_TransposeFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents ContentCtg_IncludeDataRowsFld As QuabeTor.Designer.Ui.CheckboxPropertyGridEditor
    Friend WithEvents ContentCtg_PostProcessorFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor
    Friend WithEvents ContentCtg_DaxOrDmvQueryDatasourceFld As QuabeTor.Designer.Ui.DropDownPropertyGridEditor
    Friend WithEvents ContentCtg_DaxOrDmvQueryFld As QuabeTor.Designer.Ui.ExpressionPropertyGridEditor

End Class
End Namespace
