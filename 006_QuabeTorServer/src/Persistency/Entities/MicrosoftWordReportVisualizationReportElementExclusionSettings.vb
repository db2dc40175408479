' Adds a Word-specific, persisted ExclusionBehavior to the base exclusion settings of a
' visualization report element; by default the element is excluded.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  Friend Class MicrosoftWordReportVisualizationReportElementExclusionSettings
    Inherits VisualizationReportElementExclusionSettings

    <EntityProperty()>
    Friend Property ExclusionBehavior As MicrosoftWordReport.MicrosoftWordReportVisualizationReportElementExclusionBehavior = MicrosoftWordReport.MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeElement

  End Class

End Namespace
