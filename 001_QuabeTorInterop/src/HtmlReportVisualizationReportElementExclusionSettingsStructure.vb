''' <summary>
''' Exclusion settings for HTML report elements, adding an exclusion behavior that defaults to
''' ExcludeElement.
''' </summary>
Public Class HtmlReportVisualizationReportElementExclusionSettingsStructure
  Inherits VisualizationReportElementExclusionSettingsStructure

  <InteropStructureProperty(False)> Public Property ExclusionBehavior As HtmlReportVisualizationReportElementExclusionBehavior = HtmlReportVisualizationReportElementExclusionBehavior.ExcludeElement

End Class
