''' <summary>
''' Exclusion settings for visualization report elements in Word reports; the exclusion behavior
''' starts as excluding the element.
''' </summary>
Public Class MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure
    Inherits VisualizationReportElementExclusionSettingsStructure

    <InteropStructureProperty(False)> _
    Public Property ExclusionBehavior() As MicrosoftWordReportVisualizationReportElementExclusionBehavior = MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeElement

End Class
