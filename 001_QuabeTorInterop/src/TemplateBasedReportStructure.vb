''' <summary>
''' Abstract report built from templates: an expression for template names plus read-only
''' collections of templates, elements and element groups, each created with the object and filled
''' in place.
''' </summary>
Public MustInherit Class TemplateBasedReportStructure
	Inherits ReportStructure

	<InteropStructureProperty>
	Public Property TemplateNames As ExpressionStructure = Nothing

	<InteropStructureProperty>
	Public ReadOnly Property Templates As New InteropStructureCollection(Of ReportTemplateStructure)

	<InteropStructureProperty>
	Public ReadOnly Property Elements As New InteropStructureCollection(Of ReportElementStructure)

	<InteropStructureProperty>
	Public ReadOnly Property ElementGroups As New InteropStructureCollection(Of ReportElementGroupStructure)


End Class
