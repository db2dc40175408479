''' <summary>
''' Declares report structures: a QlikView embedded report with a fixed file-type list, and a
''' repeater element made of ordered levels. Each level takes its values from a datasource field, an
''' expression or table rows, and can be sorted and filtered.
''' </summary>
Public Class QlikViewEmbeddedReportStructure
	Inherits DatasourceEmbeddedReportStructure

	Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
		' Bound 0 makes a one-element array holding FileType's default value, not an empty array.
		Return New FileType(0) {}
	End Function
End Class

Public Class RepeaterReportElementStructure
	Inherits ReportElementStructure

	<InteropStructureProperty(False)> Public Property NumberOfRepeatedItems As Byte = 1
	''' <summary>
	''' Created with the instance and read-only, so it is never Nothing. Callers add and remove
	''' levels instead of assigning a new collection.
	''' </summary>
	<InteropStructureProperty(False)> Public ReadOnly Property Levels As New InteropStructureCollection(Of RepeaterReportElementLevelStructure)
End Class

Public Class RepeaterReportElementLevelStructure
	Inherits EntityStructure

	Public Enum RepeaterReportElementLevelSource As Byte
		DatasourceField = 0
		Expression = 1
		TableRows = 2
	End Enum

	<InteropStructureProperty(False)> Public Property Source As RepeaterReportElementLevelSource = RepeaterReportElementLevelSource.DatasourceField
	<InteropStructureProperty(False)> Public Property DatasourceField As DatasourceFieldReferenceStructure = Nothing
	<InteropStructureProperty(False)> Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing
	<InteropStructureProperty(False)> Public Property Values As ExpressionStructure = Nothing
	<InteropStructureProperty(False)> Public Property SortOrder As SortOrder = SortOrder.None
	<InteropStructureProperty(False)> Public Property ValueName As String = String.Empty
	<InteropStructureProperty(False)> Public Property ValuesToFilter As ExpressionStructure = Nothing
	''' <summary>
	''' Like Levels, this collection is created with the instance and cannot be reassigned.
	''' </summary>
	<InteropStructureProperty(False)> Public ReadOnly Property FieldsToFilter As New InteropStructureCollection(Of DatasourceFieldReferenceStructure)
End Class
