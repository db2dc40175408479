''' <summary>
''' Abstract settings base whose only member is a replacement text expression.
''' </summary>
Public MustInherit Class VisualizationReportElementExclusionSettingsStructure
	Inherits EntityStructure

	<InteropStructureProperty>
	Public Property ReplacementText As ExpressionStructure = Nothing


End Class
