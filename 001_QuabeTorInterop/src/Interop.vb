''' <summary>
''' Declares assorted interop structures: wrappers around a single Boolean or Integer, and actions
''' that set a local variable, reload a datasource or clear its field filters. It also declares
''' datasource authorization with a permission list, SQL datasource bases, and per-cell settings for
''' table report elements.
''' </summary>
Public Class BooleanStructure
	Inherits InteropStructure

	<InteropStructureProperty(False)> Public Property Value As Boolean = False

	''' <summary>
	''' Kept explicitly because declaring the value constructor removes the implicit parameterless
	''' one.
	''' </summary>
	Public Sub New()
	End Sub

	Public Sub New(ByVal pValue As Boolean)
		MyBase.New()
		Me.Value = pValue
	End Sub
End Class

Public Class DatasourceAuthorizationStructure
	Inherits AuthorizationStructure

	Public Enum DatasourcePermission As Byte
		RequestDatasourceObject = 0
		SubscribeToDatasourceObject = 1
		UseAlerting = 2
	End Enum

	<InteropStructureProperty(False)> Public Property Datasource As DatasourceStructure = Nothing
	''' <summary>
	''' Defaults to an empty array rather than Nothing, so a new authorization lists no permissions
	''' and can be enumerated without a null check.
	''' </summary>
	<InteropStructureProperty(False)> Public Property Permissions() As DatasourcePermission() = {}
End Class

Public MustInherit Class DatasourceObjectExtractionParametersStructure
	Inherits EntityStructure
End Class

Public Class SetLocalVariableActionStructure
	Inherits ActionStructure

	<InteropStructureProperty(False)> Public Property Name As String = String.Empty
	<InteropStructureProperty(False)> Public Property Value As ExpressionStructure = Nothing
End Class

Public Class SqlDatasourceObjectTypeStructure
	Inherits DatasourceObjectTypeStructure

	<InteropStructureProperty(False)> Public Property Pattern As String = String.Empty
End Class

Public MustInherit Class SqlDatasourceStructure
	Inherits DatasourceStructure

	''' <summary>
	''' SQL datasources report only two features, without Filterable or Themes.
	''' </summary>
	Public Overrides Function GetFeatures() As DatasourceFeature()
		Return {DatasourceFeature.Expressions, DatasourceFeature.SqlQueries}
	End Function
End Class

Public Class ReloadDatasourceActionStructure
	Inherits ActionStructure

	<InteropStructureProperty(False)> Public Property Datasource As DatasourceStructure = Nothing
End Class

Public Class RemoveAllDatasourceFieldFiltersActionStructure
	Inherits ActionStructure

	<InteropStructureProperty(False)> Public Property Datasource As DatasourceStructure = Nothing
End Class

Public Class RemoveDatasourceFieldFilterActionStructure
	Inherits ActionStructure

	<InteropStructureProperty(False)> Public Property DatasourceField As DatasourceFieldReferenceStructure = Nothing
End Class

Public Class Int32Structure
	Inherits InteropStructure

	''' <summary>
	''' Defaults to Integer.MinValue, unlike BooleanStructure, whose parameterless instance holds
	''' False.
	''' </summary>
	<InteropStructureProperty(False)> Public Property Value As Integer = Integer.MinValue

	Public Sub New()
	End Sub

	Public Sub New(ByVal pValue As Integer)
		MyBase.New()
		Me.Value = pValue
	End Sub
End Class

Public Class TableReportElementDataTableCellSettingsStructure
	Inherits EntityStructure

	Public Enum TableReportElementDataTableCellSettingsCellSelector As Byte
		Fallback = 0
		ByCellType = 1
		ByColumnNumber = 2
		ByColumnNumberAndCellType = 3
		ByRowNumber = 4
		ByRowNumberAndCellType = 5
		ByRowAndColumnNumber = 6
		ByCustomCondition = 7
	End Enum

	<InteropStructureProperty(False)> Public Property Name As String = String.Empty
	''' <summary>
	''' Defaults to ByCellType, not to Fallback, which is the enum's zero value.
	''' </summary>
	<InteropStructureProperty(False)> Public Property Selector As TableReportElementDataTableCellSettingsCellSelector = TableReportElementDataTableCellSettingsCellSelector.ByCellType
	<InteropStructureProperty(False)> Public Property SelectorCellTypes() As DataTableCellType() = {}
	''' <summary>
	''' The four from/to bounds all start at 1, giving a range of one column and one row until they
	''' are set.
	''' </summary>
	<InteropStructureProperty(False)> Public Property SelectorFromColumnNumber As Integer = 1
	<InteropStructureProperty(False)> Public Property SelectorToColumnNumber As Integer = 1
	<InteropStructureProperty(False)> Public Property SelectorFromRowNumber As Integer = 1
	<InteropStructureProperty(False)> Public Property SelectorToRowNumber As Integer = 1
	<InteropStructureProperty(False)> Public Property SelectorCondition As ExpressionStructure = Nothing
	<InteropStructureProperty(False)> Public Property CellValue As ExpressionStructure = Nothing
	''' <summary>
	''' Created with the instance, unlike the expression properties above, which start as Nothing.
	''' </summary>
	<InteropStructureProperty(False)> Public Property StyleApplicationSettings As New DataTableCellStyleApplicationSettingsStructure
End Class
