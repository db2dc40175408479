' Builds, for the Qlik Sense connector's object-type provider, the catalogue entries for a set of
' extension visualization types, with one private function per extension family. Every function
' follows the same steps: create an empty list, append a new QlikSenseDatasourceObjectType, fill
' it inside a With block on the list's last element, repeat for each type, and return the list.
' Each entry ties a type-name Pattern to a generic object type name, one or more named extractors
' with option strings, the report element types it can feed, and a set of feature flags. The
' functions share no state, so they can be called in any order, and each call builds new objects.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense

	Partial Friend Class QlikSenseDatasourceObjectTypeProvider
		Inherits DatasourceObjectTypeProvider

		''' <summary>
		''' Returns two entries; the first is the only one in this file with its own generic object
		''' type name and dedicated extractors rather than the default ones.
		''' </summary>
		Private Function GetTrueChartObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' trueChart
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			' Last is the LINQ extension over the list, and because Add appends at the end, it is
			' the object just created; an Add placed between that Add and this With would make the
			' block configure the wrong entry.
			With objectTypes.Last
				' Keys in this file are all distinct and are built from connector, family, type
				' and a common suffix; keep any new key distinct from the others.
				.Key = "QlikSense_TrueChart_TrueChart_V0001"
				.Name = "trueChart"
				' Read as a regular expression, the anchors require the whole name to match, so
				' "trueChart" qualifies while "trueChartX" or "mytrueChart" would not.
				.Pattern = "^trueChart$"
				.GenericObjectTypeName = "QsTrueChart"
				' Each extraction facility pairs a kind, here Graphic or DataTable, with an
				' extractor name and an array of option strings; an empty array passes no options.
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseTrueChartGraphicExtractor", New String() {}))
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseTrueChartDataTableExtractor", New String() {}))
				' Across this file, TableReportElement is listed exactly when a DataTable facility
				' is registered, and SupportsTableDump appears on the same entries; keep the three
				' in step when adding or removing a table extractor.
				.VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			' trueChart Menu
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_TrueChart_TrueChartMenu_V0001"
				.Name = "trueChart Menu"
				.Pattern = "^tcmenu$"
				' Unlike the entry above, this one uses the shared generic name and the default
				' graphic extractor, with an empty option array.
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", New String() {}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				' HasHideableLegend is set only on this entry within the file, and this entry
				' lacks SupportsInitialization, which every other entry carries.
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns a single entry that only produces graphics, so its report element list holds
		''' ChartReportElement alone.
		''' </summary>
		Private Function GetClimberObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' Climber KPI
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_Climber_KPI_V0001"
				.Name = "Climber KPI"
				.Pattern = "^cl-kpi$"
				.GenericObjectTypeName = "QsVisualization"
				' Options are passed as "Name=Value" strings; this entry, like every
				' default-graphic entry in this file except the menu, sets
				' CheckForResolvedNetworkRequests to True.
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns one graphic-only entry whose pattern carries the full type name, including its
		''' suffix, since the anchors allow no partial match.
		''' </summary>
		Private Function GetNPGeoMapObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' NPGeoMap
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_NPGeoMap_NPGeoMap_V0001"
				.Name = "NPGeoMap"
				.Pattern = "^NPGeoMapSense_v3$"
				.GenericObjectTypeName = "QsVisualization"
				' This is the only entry in the file with a second graphic option; both strings
				' sit in one facility's array, and 5000 is passed through as text.
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True", "WaitTime=5000"}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns two entries: the first offers both graphic and table extraction, the second
		''' graphic only.
		''' </summary>
		Private Function GetLeapLyticsObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' Risk Heatmap
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_LeapLytics_RiskHeatmap_V0001"
				.Name = "Risk Heatmap"
				.Pattern = "^risk-heat-map$"
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				' This DataTable facility is what pairs with TableReportElement and
				' SupportsTableDump below; the default table extractor receives no options here.
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", New String() {}))
				.VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
			End With

			' Traffic Light
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			' Same With-on-Last step as above; it now targets the second entry because the Add
			' just before it appended a new object.
			With objectTypes.Last
				.Key = "QlikSense_LeapLytics_TrafficLight_V0001"
				.Name = "Traffic Light"
				.Pattern = "^traffic-light$"
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns one entry built the same way as the first entry of the previous function, with
		''' both graphic and table extraction.
		''' </summary>
		Private Function GetSoevaObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' Custom Bar Chart
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_Soeva_CustomBarChart_V0001"
				.Name = "Custom Bar Chart"
				.Pattern = "^customBarChart$"
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", New String() {}))
				.VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns one graphic-only entry; its Key segment and its Pattern use the same type name,
		''' while Name holds the display text.
		''' </summary>
		Private Function GetExcelcioObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			' Circular Dual Gauge
			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_Excelcio_QSenseGauge_V0001"
				.Name = "Circular Dual Gauge"
				.Pattern = "^QSenseGauge$"
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			Return objectTypes
		End Function

		''' <summary>
		''' Returns one graphic-only entry with the same three features as the other single-chart
		''' entries: initialization, subchart extraction and indented-row pivoting.
		''' </summary>
		Private Function GetInphinityObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
			Dim objectTypes As New List(Of QlikSenseDatasourceObjectType)

			objectTypes.Add(New QlikSenseDatasourceObjectType())
			With objectTypes.Last
				.Key = "QlikSense_Inphinity_Flow_V0001"
				.Name = "Inphinity Flow"
				.Pattern = "^inphinity-flow$"
				.GenericObjectTypeName = "QsVisualization"
				.ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
				.VisualizationReportElementTypeNames = {"ChartReportElement"}
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTrueChartSubChartExtraction))
				.Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
			End With

			' The declared return type is IEnumerable, but the value is the List itself, so the
			' caller receives the same mutable objects the function built.
			Return objectTypes
		End Function
	End Class

End Namespace
