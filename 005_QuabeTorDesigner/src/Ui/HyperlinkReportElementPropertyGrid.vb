' Binds a hyperlink report element to the editor fields of a property grid. LoadEntity copies the
' element's values into the fields, and SaveEntity writes them back. Exclusion settings go through
' one of four format-specific fields, picked by the runtime type of the current report (HTML,
' Excel, PowerPoint or Word). Load and save make the same choice, so the settings round-trip
' through one field. GetTitle and GetNameEditor give the base grid its heading and the field that
' holds the name.
Imports System.ComponentModel
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Class HyperlinkReportElementPropertyGrid
    Inherits PropertyGrid

    ''' <summary>
    ''' Entity is cast again on every access, so each member always works on the entity the grid
    ''' currently holds.
    ''' </summary>
    Private ReadOnly Property HyperlinkElement As HyperlinkReportElementStructure
        Get
            Return Me.Entity.CastAs(Of HyperlinkReportElementStructure)()
        End Get
    End Property

    Protected Overrides Function GetTitle() As String
        ' The element's current name fills the localized title template, so the heading follows
        ' renames once it is rebuilt.
        Return RuntimeContext.Localize("[@Designer.Ui.HyperlinkReportElementPropertyGrid.Title@]", Me.HyperlinkElement.Name)
    End Function

    Protected Overrides Sub LoadEntity()
        Me.GeneralCtg_NameFld.Value = Me.HyperlinkElement.Name
        Me.GeneralCtg_CodeFld.Value = Me.HyperlinkElement.Code
        Me.GeneralCtg_ConditionFld.Value = Me.HyperlinkElement.Condition
        Me.PreparationActionsCtg_PreparationActionsEdt.Value = Me.HyperlinkElement.PreparationActions
        Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value = Me.HyperlinkElement.FailOnFilterException

        Me.ContentCtg_UrlFld.Value = Me.HyperlinkElement.Url
        Me.ContentCtg_TextFld.Value = Me.HyperlinkElement.Text

        ' The match is on the exact runtime type, so a report of any other type, including a
        ' subclass, leaves every exclusion field unloaded.
        Select Case DataContext.Report.GetType
            Case GetType(HtmlReportStructure)
                ' For HTML reports, the field is limited to the ExcludeElement behavior before its
                ' value is set.
                Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.SetAvailableBehaviors(New HtmlReportVisualizationReportElementExclusionBehavior() {
                                                                                                                       HtmlReportVisualizationReportElementExclusionBehavior.ExcludeElement})
                ' The stored settings are cast to the HTML-specific structure, which assumes they
                ' were created for this report's format.
                Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value = CType(Me.HyperlinkElement.ExclusionSettings, HtmlReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftExcelReportStructure)
                Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value = CType(Me.HyperlinkElement.ExclusionSettings, MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftPowerPointReportStructure)
                Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value = CType(Me.HyperlinkElement.ExclusionSettings, MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure)
            Case GetType(MicrosoftWordReportStructure)
                Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value = CType(Me.HyperlinkElement.ExclusionSettings, MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure)
        End Select
    End Sub

    Friend Overrides Sub SaveEntity()
        Me.HyperlinkElement.Name = Me.GeneralCtg_NameFld.Value
        Me.HyperlinkElement.Code = Me.GeneralCtg_CodeFld.Value
        Me.HyperlinkElement.Condition = Me.GeneralCtg_ConditionFld.Value
        Me.HyperlinkElement.FailOnFilterException = Me.PreparationActionsCtg_FailOnFilterExceptionFld.Value

        Me.HyperlinkElement.Url = Me.ContentCtg_UrlFld.Value
        Me.HyperlinkElement.Text = Me.ContentCtg_TextFld.Value

        ' These branches must mirror LoadEntity, so the settings are read back from the same field
        ' that received them.
        Select Case DataContext.Report.GetType
            Case GetType(HtmlReportStructure)
                Me.HyperlinkElement.ExclusionSettings = Me.ExclusionSettingsCtg_HtmlReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftExcelReportStructure)
                Me.HyperlinkElement.ExclusionSettings = Me.ExclusionSettingsCtg_MicrosoftExcelReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftPowerPointReportStructure)
                Me.HyperlinkElement.ExclusionSettings = Me.ExclusionSettingsCtg_MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsFld.Value
            Case GetType(MicrosoftWordReportStructure)
                Me.HyperlinkElement.ExclusionSettings = Me.ExclusionSettingsCtg_MicrosoftWordReportVisualizationReportElementExclusionSettingsFld.Value
        End Select
    End Sub

    ''' <summary>
    ''' The name field is handed to the base grid, which can then work with the name editor
    ''' directly.
    ''' </summary>
    Protected Overrides Function GetNameEditor() As TextPropertyGridEditor
        Return Me.GeneralCtg_NameFld
    End Function
End Class
End Namespace
