' Supplies two SQL datasource object types, one for tables and one for views. They differ only in
' key, name and pattern. Both extract through the same data-table facility, render as table report
' elements and support clicking.
Namespace Connectors.QlikSense
	''' <summary>
	''' Object types representing a table or a view of an SQL datasource. 
	''' </summary>
	Friend Class SqlDatasourceObjectTypeProvider
		Inherits DatasourceObjectTypeProvider

		''' <summary>
		''' Builds a fresh list on every call, so each caller receives new instances that it can
		''' change without affecting other callers.
		''' </summary>
		Friend Overrides Function GetObjectTypes() As IEnumerable(Of Persistency.Entities.DatasourceObjectType)
			Dim objectTypes As New List(Of Persistency.Entities.DatasourceObjectType)

			objectTypes.Add(New Persistency.Entities.SqlDatasourceObjectType)
			' Last returns the entry added on the line above, so the With block configures that
			' new object. Moving the Add below the block would configure the previous entry, or
			' fail on an empty list.
			With objectTypes.Last.CastAs(Of Persistency.Entities.SqlDatasourceObjectType)
				.Key = "Sql_Stock_Table_V0001"
				.Name = "Table"
				' The anchors make the pattern match only the whole string table, not longer names
				' that merely contain it.
				.Pattern = "^table$"
				.ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("DataTable", "SqlDataTableExtractor", New String() {}))
				.VisualizationReportElementTypeNames = {"TableReportElement"}
				.Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
			End With

			objectTypes.Add(New Persistency.Entities.SqlDatasourceObjectType)
			With objectTypes.Last.CastAs(Of Persistency.Entities.SqlDatasourceObjectType)
				' Only key, name and pattern set this entry apart from the table type above. Its
				' facility, visualization and feature settings are identical.
				.Key = "Sql_Stock_View_V0001"
				.Name = "View"
				.Pattern = "^view$"
				.ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("DataTable", "SqlDataTableExtractor", New String() {}))
				.VisualizationReportElementTypeNames = {"TableReportElement"}
				.Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
			End With

			Return objectTypes
		End Function
	End Class
End Namespace
