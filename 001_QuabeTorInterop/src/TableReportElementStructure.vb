''' <summary>
''' Visualization report element describing a table: where its data comes from, which parts and
''' columns show, how widths and heights are set, and pivot, export and per-cell settings. The
''' nested enums are Byte-based, and the properties default to an unset or all-inclusive state.
''' </summary>
Public Class TableReportElementStructure
	Inherits VisualizationReportElementStructure

	''' <summary>
	''' Byte enum numbered from zero in declaration order, so DatasourceObject is 0 and
	''' DaxOrDmvQuery is 2; inserting or reordering members changes those numbers.
	''' </summary>
	Public Enum TableReportElementSource As Byte
		DatasourceObject
		SqlQuery
		DaxOrDmvQuery
	End Enum
	Public Enum TableReportElementColumnSelector As Byte

		AllColumns

		IncludeSpecified
		ExcludeSpecified

	End Enum
	''' <summary>
	''' Shares DoNotSet and KeepOriginal with the row height enum below, but only this one offers
	''' Percentage.
	''' </summary>
	Public Enum TableReportElementColumnWidthType As Byte

		DoNotSet
		KeepOriginal

		Automatic
		Pixels
		Percentage

	End Enum
	Public Enum TableReportElementRowHeightType As Byte

		DoNotSet
		KeepOriginal

		Automatic
		Pixels

	End Enum


	''' <summary>
	''' Each Source value has its own inputs: DatasourceObject stands alone, while SqlQuery and
	''' DaxOrDmvQuery each pair a query expression with its own datasource.
	''' </summary>
	<InteropStructureProperty>
	Public Property Source As TableReportElementSource = TableReportElementSource.DatasourceObject

	<InteropStructureProperty>
	Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing

	<InteropStructureProperty>
	Public Property SqlQueryDatasource As DatasourceStructure = Nothing

	<InteropStructureProperty>
	Public Property SqlQuery As ExpressionStructure = Nothing

	<InteropStructureProperty>
	Public Property DaxOrDmvQueryDatasource As DatasourceStructure = Nothing

	<InteropStructureProperty>
	Public Property DaxOrDmvQuery As ExpressionStructure = Nothing

	<InteropStructureProperty>
	Public Property PostProcessor As ExpressionStructure = Nothing


	<InteropStructureProperty>
	Public Property IncludeHeader As Boolean = True

	<InteropStructureProperty>
	Public Property IncludeTotals As Boolean = True

	<InteropStructureProperty>
	Public Property IncludeDataRows As Boolean = True

	<InteropStructureProperty>
	Public Property NullValue As ExpressionStructure = Nothing

	<InteropStructureProperty>
	Public Property Transpose As Boolean = False


	''' <summary>
	''' Paired with ColumnNumbers below; with the AllColumns default, ColumnNumbers stays Nothing.
	''' </summary>
	<InteropStructureProperty>
	Public Property ColumnSelector As TableReportElementColumnSelector = TableReportElementColumnSelector.AllColumns

	<InteropStructureProperty>
	Public Property ColumnNumbers As ExpressionStructure = Nothing


	<InteropStructureProperty>
	Public Property ColumnWidthType As TableReportElementColumnWidthType = TableReportElementColumnWidthType.DoNotSet
	
	<InteropStructureProperty>
	Public Property ColumnWidth As ExpressionStructure = Nothing


	<InteropStructureProperty>
	Public Property RowHeightType As TableReportElementRowHeightType = TableReportElementRowHeightType.DoNotSet

	<InteropStructureProperty>
	Public Property RowHeight As ExpressionStructure = Nothing


	<InteropStructureProperty>
	Public Property PivotSettings As DataTablePivotSettingsStructure = Nothing

	<InteropStructureProperty>
	Public Property ExportSettings As DataTableExportSettingsStructure = Nothing

	''' <summary>
	''' Read-only, so one collection instance lasts for the object's lifetime, whereas
	''' ExtractionParametersCollection below has a setter and can be replaced, even with Nothing.
	''' </summary>
	<InteropStructureProperty>
	Public ReadOnly Property CellSettings As New InteropStructureCollection(Of TableReportElementDataTableCellSettingsStructure)

	<InteropStructureProperty>
	Public Property ExtractionParametersCollection As New DatasourceObjectExtractionParametersCollectionStructure


End Class
