' Edits a chart report element in a property grid. LoadEntity copies the element's values into the
' editor fields, and SaveEntity writes them back. UpdateUi shows or hides editors based on two
' things: the features of the selected datasource object and the runtime type of
' Data.DataContext.Report. Committing a new datasource object or new TrueChart parameters calls
' UpdateUi again, so visibility follows the current choices. There are four exclusion-settings
' editors, one per report kind; only the one that matches the current report is loaded, saved and
' shown.
Namespace Ui
Partial Class ChartReportElementPropertyGrid
    Inherits PropertyGrid

    ''' <summary>
    ''' Every access casts Entity again, so all reads and writes in this class go to whatever entity
    ''' the grid currently holds.
    ''' </summary>
    Private ReadOnly Property ChartElement As QuabeTor.Interop.ChartReportElementStructure
        Get
            Return Entity.CastAs(Of QuabeTor.Interop.ChartReportElementStructure)()
        End Get
    End Property

    Protected Overrides Function GetTitle() As String
        ' The element's name is passed as the argument to the localized title text.
        Return Runtime.RuntimeContext.Localize("[@Designer.Ui.ChartReportElementPropertyGrid.Title@]", ChartElement.Name)
    End Function

    Protected Overrides Sub LoadEntity()
        GeneralCtg_NameFld.Value = ChartElement.Name
        GeneralCtg_CodeFld.Value = ChartElement.Code
        GeneralCtg_ConditionFld.Value = ChartElement.Condition
        PreparationActionsCtg_PreparationActionsEdt.Value = ChartElement.PreparationActions
        PreparationActionsCtg_FailOnFilterExceptionFld.Value = ChartElement.FailOnFilterException
        ContentCtg_DatasourceObjectFld.Value = ChartElement.DatasourceObject
        ContentCtg_QualityFld.Value = ChartElement.Quality
        ' The editor shows the scale as an integer percentage, so a ScaleFactor of 1.25 displays
        ' as 125. CInt rounds fractional percentages: 1.255 gives 125.5, which becomes 126 and is
        ' saved back as 1.26.
        ContentCtg_ScaleFld.Value = CInt(Decimal.Multiply(ChartElement.ScaleFactor, 100))
        ContentCtg_ShowTitleFld.Value = ChartElement.ShowTitle
        ' Only the TrueChart entry is read from the extraction parameters collection; any other
        ' parameter types in it are left alone.
        TrueChartParametersCtg_TrueChartParametersFld.Value = ChartElement.ExtractionParametersCollection.GetExtractionParameters(Of QuabeTor.Interop.TrueChartGraphicExtractionParametersStructure)()
        CroppingCtg_CroppingSettingsFld.Value = ChartElement.CroppingSettings

        ' The cases compare exact types with GetType. Any other report type matches no case and
        ' leaves all four exclusion editors unset.
        Select Case Data.DataContext.Report.GetType()
            Case GetType(QuabeTor.Interop.HtmlReportStructure)
                ' CType requires ExclusionSettings to be Nothing or of the matching settings type;
                ' any other type raises InvalidCastException during load.
                ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value = CType(ChartElement.ExclusionSettings, QuabeTor.Interop.HtmlReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftExcelReportStructure)
                ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value = CType(ChartElement.ExclusionSettings, QuabeTor.Interop.MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftPowerPointReportStructure)
                ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value = CType(ChartElement.ExclusionSettings, QuabeTor.Interop.MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(QuabeTor.Interop.MicrosoftWordReportStructure)
                ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value = CType(ChartElement.ExclusionSettings, QuabeTor.Interop.MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure)
        End Select
    End Sub

    Friend Overrides Sub SaveEntity()
        ChartElement.Name = GeneralCtg_NameFld.Value
        ChartElement.Code = GeneralCtg_CodeFld.Value
        ChartElement.Condition = GeneralCtg_ConditionFld.Value
        ChartElement.FailOnFilterException = PreparationActionsCtg_FailOnFilterExceptionFld.Value
        ChartElement.DatasourceObject = ContentCtg_DatasourceObjectFld.Value
        ChartElement.Quality = ContentCtg_QualityFld.Value
        ChartElement.ScaleFactor = Decimal.Divide(ContentCtg_ScaleFld.Value, 100)
        ChartElement.ShowTitle = ContentCtg_ShowTitleFld.Value
        ' The TrueChart parameters are always removed first and re-added only when the selected
        ' datasource object supports them. Switching to an object without that feature therefore
        ' drops the old parameters instead of keeping stale ones.
        ChartElement.ExtractionParametersCollection.RemoveExtractionParameters(Of QuabeTor.Interop.TrueChartGraphicExtractionParametersStructure)()
        If CurrentlySupportsTrueChartExtractionParameters() Then
            ChartElement.ExtractionParametersCollection.SetExtractionParameters(TrueChartParametersCtg_TrueChartParametersFld.Value)
        End If
        ChartElement.CroppingSettings = CroppingCtg_CroppingSettingsFld.Value

        ' This uses the same exact-type dispatch as LoadEntity, so only the editor for the current
        ' report kind is written back to ExclusionSettings.
        Select Case Data.DataContext.Report.GetType()
            Case GetType(QuabeTor.Interop.HtmlReportStructure)
                ChartElement.ExclusionSettings = ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftExcelReportStructure)
                ChartElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftPowerPointReportStructure)
                ChartElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(QuabeTor.Interop.MicrosoftWordReportStructure)
                ChartElement.ExclusionSettings = ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value
        End Select
    End Sub

    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return GeneralCtg_NameFld
    End Function

    ''' <summary>
    ''' Returns False when no datasource object is selected. It also returns False when TrueChart
    ''' extraction applies and the mode is anything other than ExtractFullChart. Otherwise the
    ''' answer is whether the object's type has the HasHideableTitle feature.
    ''' </summary>
    Private Function CurrentlySupportsShownOrHiddenTitle() As Boolean
        Dim objObject As QuabeTor.Interop.DatasourceObjectStructure = Nothing

        objObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
        If objObject Is Nothing Then
            Return False
        End If

        If CurrentlySupportsTrueChartExtractionParameters() Then
            If TrueChartParametersCtg_TrueChartParametersFld.Value.ExtractionMode <> QuabeTor.Interop.TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractFullChart Then
                Return False
            End If
        End If

        Return objObject.Type.SupportsFeature(QuabeTor.Interop.DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.HasHideableTitle)
    End Function

    ''' <summary>
    ''' Both SaveEntity and UpdateUi use this check, so the TrueChart category is visible exactly
    ''' when its value would be saved.
    ''' </summary>
    Private Function CurrentlySupportsTrueChartExtractionParameters() As Boolean
        Dim objObject As QuabeTor.Interop.DatasourceObjectStructure = Nothing

        objObject = ContentCtg_DatasourceObjectFld.GetDatasourceObject()
        If objObject Is Nothing Then
            Return False
        End If

        Return objObject.Type.SupportsFeature(QuabeTor.Interop.DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction)
    End Function

    Friend Overrides Sub UpdateUi()
        ' The base update runs first, and the chart-specific visibility is then applied on top of
        ' it.
        MyBase.UpdateUi()

        ' The result depends on the TrueChart extraction mode as well as the datasource object, so
        ' it can change after either editor commits.
        ContentCtg_ShowTitleFld.Visible = CurrentlySupportsShownOrHiddenTitle()
        TrueChartParametersCtg.Visible = CurrentlySupportsTrueChartExtractionParameters()

        ' TypeOf also matches derived report types, unlike the exact GetType cases in LoadEntity
        ' and SaveEntity; a report of any other type hides all four editors.
        ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Visible = TypeOf Data.DataContext.Report Is QuabeTor.Interop.HtmlReportStructure
        ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Visible = TypeOf Data.DataContext.Report Is QuabeTor.Interop.MicrosoftExcelReportStructure
        ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Visible = TypeOf Data.DataContext.Report Is QuabeTor.Interop.MicrosoftPowerPointReportStructure
        ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Visible = TypeOf Data.DataContext.Report Is QuabeTor.Interop.MicrosoftWordReportStructure
    End Sub

    ''' <summary>
    ''' A new datasource object can change which features apply, so visibility is recalculated. The
    ''' context returned by CreateUpdateContext stays open until the Using block ends.
    ''' </summary>
    Private Sub ContentCtg_DatasourceObjectFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ContentCtg_DatasourceObjectFld.ValueCommitted
        Using CreateUpdateContext()
            UpdateUi()
        End Using
    End Sub

    ''' <summary>
    ''' Changing the extraction mode away from ExtractFullChart hides the show-title editor, so the
    ''' UI is refreshed here as well.
    ''' </summary>
    Private Sub TrueChartParametersCtg_TrueChartParametersFld_ValueCommitted(pEditor As PropertyGridEditor) Handles TrueChartParametersCtg_TrueChartParametersFld.ValueCommitted
        Using CreateUpdateContext()
            UpdateUi()
        End Using
    End Sub

End Class
End Namespace
