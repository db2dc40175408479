' Adds a PowerPoint-specific, persisted ExclusionBehavior to the base exclusion settings of a
' visualization report element; by default the element is excluded.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  Friend Class MicrosoftPowerPointReportVisualizationReportElementExclusionSettings
    Inherits VisualizationReportElementExclusionSettings

    <EntityProperty()>
    Friend Property ExclusionBehavior As MicrosoftPowerPointReport.MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior = MicrosoftPowerPointReport.MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement

  End Class

End Namespace
