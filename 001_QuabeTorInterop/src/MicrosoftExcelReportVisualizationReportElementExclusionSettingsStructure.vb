''' <summary>
''' Exclusion settings for visualization report elements in Excel reports; the exclusion behavior
''' starts as excluding the element.
''' </summary>
Public Class MicrosoftExcelReportVisualizationReportElementExclusionSettingsStructure
    Inherits VisualizationReportElementExclusionSettingsStructure

    <InteropStructureProperty(False)> _
    Public Property ExclusionBehavior() As MicrosoftExcelReportVisualizationReportElementExclusionBehavior = MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement

End Class
