''' <summary>
''' Exclusion settings for visualization report elements in PowerPoint reports; the exclusion
''' behavior starts as excluding the element.
''' </summary>
Public Class MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure
    Inherits VisualizationReportElementExclusionSettingsStructure

    <InteropStructureProperty(False)> _
    Public Property ExclusionBehavior() As MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior = MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

End Class
