''' <summary>
''' Abstract report element base that can carry exclusion settings, defaulting to Nothing.
''' </summary>
Public MustInherit Class VisualizationReportElementStructure
	Inherits ReportElementStructure


	<InteropStructureProperty>
	Public Property ExclusionSettings As VisualizationReportElementExclusionSettingsStructure = Nothing


End Class
