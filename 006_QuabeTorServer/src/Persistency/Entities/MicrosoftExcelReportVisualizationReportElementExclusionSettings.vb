' Adds an Excel-specific, persisted ExclusionBehavior to the base exclusion settings of a
' visualization report element; by default the element is excluded.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  Friend Class MicrosoftExcelReportVisualizationReportElementExclusionSettings
    Inherits VisualizationReportElementExclusionSettings

    <EntityProperty()>
    Friend Property ExclusionBehavior As MicrosoftExcelReport.MicrosoftExcelReportVisualizationReportElementExclusionBehavior = MicrosoftExcelReport.MicrosoftExcelReportVisualizationReportElementExclusionBehavior.ExcludeElement

  End Class

End Namespace
