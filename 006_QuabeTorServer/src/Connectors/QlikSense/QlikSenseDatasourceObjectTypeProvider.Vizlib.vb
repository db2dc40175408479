' Builds the catalogue of extension object types that the Qlik Sense connector recognises,
' returning 22 freshly created QlikSenseDatasourceObjectType entries from one private function of
' the provider. Each entry pairs a key and display name with an anchored name pattern, a generic
' object type name, the extraction facilities that pull a graphic or a data table from the object,
' the report element types it may appear as, and a set of feature flags. Every entry is made by
' adding an empty object to a local list and then filling in the last list element, so that
' add-then-configure order must be kept. The entries take two shapes: graphic-only ones offered as
' chart elements, and ones with a data table extractor offered as chart or table elements.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense
    Partial Friend Class QlikSenseDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider

        ''' <summary>
        ''' Private, so only code inside this class can call it. Nothing is cached: each call builds
        ''' a new list and new entry objects, so a caller that changes an entry's features or
        ''' facilities does not affect the result of a later call. The entries come back in the
        ''' order they are added here.
        ''' </summary>
        Private Function GetVizlibObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
            ' A List is used rather than an array so each entry can be appended and then reached
            ' through Last() while it is being configured; it is returned as IEnumerable, so
            ' callers only need to enumerate it.
            Dim datasourceObjectTypes = New List(Of QlikSenseDatasourceObjectType)()

            ' Every block in this function follows the same two steps: append a blank
            ' QlikSenseDatasourceObjectType, then configure it in the With block that follows.
            ' Moving the Add below its With block would make that block overwrite the previous
            ' entry instead of the new one.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())

            ' Last() resolves to the object appended on the line above because nothing else adds
            ' to the list in between; the With block evaluates it once and applies every following
            ' member assignment to that same instance.
            With datasourceObjectTypes.Last()
                ' Keys share one layout of a connector prefix, a group name, an item name and a
                ' suffix, and all 22 keys in this function are distinct. A new entry should keep a
                ' key of its own, because the key is the only field here that is unique to every
                ' entry.
                .Key = "QlikSense_Vizlib_VizlibButton_V0001"
                .Name = "Vizlib Button"
                ' The pattern is anchored at both ends with ^ and $; read as a regular expression,
                ' "^VizlibButton$" matches only the exact name VizlibButton and not a longer name
                ' that merely contains it, such as VizlibButtonGroup.
                .Pattern = "^VizlibButton$"
                ' Most entries share "QsVisualization" as their generic object type name. Only the
                ' three entries that also have a dedicated data table extractor (the table, the
                ' finance report and the pivot table) use a name of their own.
                .GenericObjectTypeName = "QsVisualization"
                ' The graphic facility takes its options as an array of Name=Value strings. Every
                ' entry passes "CheckForResolvedNetworkRequests=True"; only the filter and the KPI
                ' entries add more options.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Entries that register only a graphic facility, like this one, are offered solely
                ' as "ChartReportElement". Every entry in this function that also registers a
                ' "DataTable" facility lists "TableReportElement" as well.
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' All 22 entries add SupportsTableDump, SupportsSimpleTableExtraction and
                ' AcceptsDataTablePivotSettings. The graphic-only entries stop at these three,
                ' while every entry with a data table facility also adds
                ' AcceptsDataTablePivotExpansionSettings.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' The table entry is the first of the three that combine a type-specific generic
            ' object type name with a type-specific data table extractor.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibTable_V0001"
                .Name = "Vizlib Table"
                .Pattern = "^VizlibTable$"
                ' "QsVizlibTable" is used instead of the shared "QsVisualization", so this entry's
                ' generic object type name differs from the chart-like entries around it.
                .GenericObjectTypeName = "QsVizlibTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Unlike the graphic facility, the data table facility is built from only a name
                ' and an extractor, with no option strings. It points at a table-specific
                ' extractor, whereas the charts below use "QlikSenseDefaultDataTableExtractor".
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseVizlibTableDataTableExtractor"))
                ' Having a data table facility, this entry is offered both as a chart element and
                ' as a table element, in that order.
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
                ' HasTitle appears on only three entries, the table, the finance report and the
                ' pivot table, which are also the three with their own generic object type name.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The filter is graphic-only, so it has no data table facility and is offered only as
            ' a chart element, yet it still carries the three feature flags shared by all entries.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibFilter_V0001"
                .Name = "Vizlib Filter"
                .Pattern = "^VizlibFilter$"
                .GenericObjectTypeName = "QsVisualization"
                ' This is the only entry that passes "WaitTime=10000", and one of two, with the
                ' KPI entry, that passes "CheckForStaticImage=True"; all three options go to the
                ' same default graphic extractor in the order listed.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"WaitTime=10000", "CheckForResolvedNetworkRequests=True", "CheckForStaticImage=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' The bar chart sets the standard chart shape reused by most later entries: shared
            ' generic name, default graphic and default data table extractors, both report element
            ' types, and four feature flags.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibBarChart_V0001"
                .Name = "Vizlib Bar Chart"
                .Pattern = "^VizlibBarChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' "QlikSenseDefaultDataTableExtractor" is the shared data table extractor; only
                ' the table, finance report and pivot table entries name a different one.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The pie chart uses the same configuration as the bar chart and differs only in key,
            ' display name and pattern.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibPieChart_V0001"
                .Name = "Vizlib Pie Chart"
                .Pattern = "^VizlibPieChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The activity gauge is graphic-only, configured the same way as the button entry
            ' apart from its key, name and pattern.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibActivityGauge_V0001"
                .Name = "Vizlib Activity Gauge"
                .Pattern = "^VizlibActivityGauge$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' The advanced text object also has only a graphic facility, so it is offered solely
            ' as a chart element.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibAdvancedTextObject_V0001"
                .Name = "Vizlib Advanced Text Object"
                .Pattern = "^VizlibAdvancedTextObject$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' Here the key's item name, "MekkoChart", differs from the name in the pattern,
            ' "^VizlibMekkoChart$"; the pattern governs matching and the key governs identity, so
            ' either can change without touching the other.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_MekkoChart_V0001"
                .Name = "Vizlib Mekko Chart"
                .Pattern = "^VizlibMekkoChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The calendar is graphic-only and offered solely as a chart element.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibCalendar_V0001"
                .Name = "Vizlib Calendar"
                .Pattern = "^VizlibCalendar$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' The heatmap follows the standard chart shape, with both the default graphic and
            ' default data table extractors.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibHeatmap_V0001"
                .Name = "Vizlib Heatmap"
                .Pattern = "^VizlibHeatmap$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The KPI is graphic-only, but unlike the other graphic-only entries it passes an
            ' extra option to its graphic extractor.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibKPI_V0001"
                .Name = "Vizlib KPI"
                .Pattern = "^VizlibKPI$"
                .GenericObjectTypeName = "QsVisualization"
                ' Options are listed in the order they are passed:
                ' "CheckForResolvedNetworkRequests=True" first and then
                ' "CheckForStaticImage=True", with no "WaitTime" option, unlike the filter entry.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True", "CheckForStaticImage=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
            End With

            ' From the line chart down to the story timeline, every entry repeats the standard
            ' chart shape of the bar chart.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibLineChart_V0001"
                .Name = "Vizlib Line Chart"
                .Pattern = "^VizlibLineChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The sankey chart has the standard chart shape: two extraction facilities, two report
            ' element types and four feature flags.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibSankeyChart_V0001"
                .Name = "Vizlib Sankey Chart"
                .Pattern = "^VizlibSankeyChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The scatter chart has the standard chart shape, with the default data table
            ' extractor.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibScatterChart_V0001"
                .Name = "Vizlib Scatter Chart"
                .Pattern = "^VizlibScatterChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The Venn diagram has the standard chart shape; only its key, name and pattern
            ' distinguish it.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibVennDiagram_V0001"
                .Name = "Vizlib Venn Diagram"
                .Pattern = "^VizlibVennDiagram$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The combo chart has the standard chart shape, offered as a chart or a table element.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibComboChart_V0001"
                .Name = "Vizlib Combo Chart"
                .Pattern = "^VizlibComboChart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The key and pattern both use "VizlibGantt", while the display name adds "Chart";
            ' only Name is meant for display here, so it may read differently from the
            ' identifiers.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibGantt_V0001"
                .Name = "Vizlib Gantt Chart"
                .Pattern = "^VizlibGantt$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The ridgeline plot has the standard chart shape, with the default data table
            ' extractor.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibRidgelinePlot_V0001"
                .Name = "Vizlib Ridgeline Plot"
                .Pattern = "^VizlibRidgelinePlot$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The key item name "VizlibWaterfallChartPlot" is longer than the name in the pattern,
            ' "^VizlibWaterfall$"; matching follows the pattern, so only the exact name
            ' VizlibWaterfall is matched.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibWaterfallChartPlot_V0001"
                .Name = "Vizlib Waterfall Chart"
                .Pattern = "^VizlibWaterfall$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The story timeline has the standard chart shape, but its pattern is written entirely
            ' in lower case, unlike every other pattern in this function.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibStoryTimelinePlot_V0001"
                .Name = "Vizlib Story Timeline"
                .Pattern = "^vizlibstorytimeline$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The finance report is the most fully featured entry, combining a type-specific
            ' generic name and extractor with the extra column-width and clicking flags.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibFinanceReport_V0001"
                .Name = "Vizlib Finance Report"
                ' This is the only pattern that does not follow the Vizlib-name style; it is
                ' anchored the same way, so "cl-finance-report" has to match the whole name.
                .Pattern = "^cl-finance-report$"
                ' The type-specific generic name "QsVizlibFinanceReport" sets this entry apart
                ' from the chart entries, like the table and pivot table entries.
                .GenericObjectTypeName = "QsVizlibFinanceReport"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' A finance-report-specific extractor takes the place of the default data table
                ' extractor, while the graphic facility stays the shared default with the usual
                ' single option.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseVizlibFinanceReportDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                ' ProvidesColumnWidths and SupportsClicking appear on only two entries, this one
                ' and the pivot table; the other 20 entries add neither flag.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The pivot table is the last entry and mirrors the finance report's feature set, with
            ' its own generic name and its own data table extractor.
            datasourceObjectTypes.Add(New QlikSenseDatasourceObjectType())
            With datasourceObjectTypes.Last()
                .Key = "QlikSense_Vizlib_VizlibPivotTable_V0001"
                .Name = "Vizlib Pivot Table"
                .Pattern = "^VizlibPivotTable$"
                ' "QsVizlibPivotTable" is the third type-specific generic name, alongside the
                ' table and the finance report.
                .GenericObjectTypeName = "QsVizlibPivotTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' The pivot-table-specific extractor is the third dedicated data table extractor
                ' in this function, alongside the table and finance report extractors.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseVizlibPivotTableDataTableExtractor"))

                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsTableDump))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                ' Here ProvidesColumnWidths and SupportsClicking sit between HasTitle and the
                ' pivot settings flag, the same order the finance report uses.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
            End With

            ' The list goes back as it stands, with 22 entries in insertion order; it is typed as
            ' IEnumerable, so callers are not handed the List interface.
            Return datasourceObjectTypes
        End Function
    End Class
End Namespace
