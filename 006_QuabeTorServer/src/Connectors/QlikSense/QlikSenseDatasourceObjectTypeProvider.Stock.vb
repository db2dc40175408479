' Builds the fixed set of QlikSenseDatasourceObjectType definitions that this part of
' QlikSenseDatasourceObjectTypeProvider contributes, with one definition per datasource object
' type string. Each definition pairs a Pattern for that type string with a Key, a display Name, a
' GenericObjectTypeName, extraction facilities that name an extractor for each output kind, the
' report element types the object can feed, and a set of feature flags. GetStockObjectTypes fills
' a new list by appending an instance and then setting it up through With ots.Last, so each block
' changes only the entry it has just added. No state is kept between calls.
Option Strict Off
Imports QuabeTor.Server.Persistency.Entities
Namespace Connectors.QlikSense
    Partial Friend Class QlikSenseDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider
        ''' <summary>
        ''' Returns 38 definitions in the order they are appended and builds a new list on every
        ''' call. Most patterns are anchored at both ends. The two that anchor only the start have
        ''' prefixes no other pattern shares. So no type string can match two patterns, and a lookup
        ''' that takes the first match finds the same entry whatever the order of the list.
        ''' </summary>
        Private Function GetStockObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)
            ' Collects the definitions. Every block below appends one New instance and configures
            ' it right away, so each Add must come directly before its With block.
            Dim ots As New List(Of QlikSenseDatasourceObjectType)
            'Visualizations
            ots.Add(New QlikSenseDatasourceObjectType)
            ' Enumerable.Last returns the instance appended on the line above. If a With were
            ' placed before its Add, it would change the previous entry instead. In this first
            ' block it would also meet an empty list, and Last would throw
            ' InvalidOperationException.
            With ots.Last
                ' Every key is QlikSense_Stock_ followed by a type-specific part and the suffix
                ' _V0001. All 38 keys in the list are distinct, so a new entry needs a key not
                ' already used here.
                .Key = "QlikSense_Stock_Sheet_V0001"
                ' Display name. Unlike Key it is not unique in this list, because two bullet chart
                ' entries both use Bullet Chart.
                .Name = "Sheet"
                ' Read as a regular expression, this pattern is anchored at both ends. The type
                ' string sheet matches, while sheets or mysheet do not.
                .Pattern = "^sheet$"
                ' Sheet, the three container kinds, Table, the two pivot tables, Box Plot, P&L
                ' Pivot and Straight Table each name their own generic object type. The other 28
                ' entries all share QsVisualization.
                .GenericObjectTypeName = "QsSheet"
                ' A facility takes an output kind, an extractor name and an array of Name=Value
                ' option strings. Sheet and the three container entries name their own graphic
                ' extractors, and every other entry uses QlikSenseDefaultGraphicExtractor. Every
                ' Graphic facility in the list passes CheckForResolvedNetworkRequests=True.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseSheetGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Sheet lists only ChartReportElement and registers no DataTable facility.
                ' Throughout this list, TableReportElement appears on exactly the entries that
                ' also register a DataTable facility.
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' Features are added one per Add call onto a collection that must already exist on
                ' the new instance, since Add on Nothing would throw NullReferenceException.
                ' SupportsVisitorUrl is set on every entry except Network Chart.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                ' Sheet has SupportsSimpleGraphicExtraction, unlike the three container entries
                ' that follow. Those also use dedicated graphic extractors, but they leave this
                ' flag out.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' HasTitle is set on all 38 entries.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                ' HasHideableTitle appears only on this Sheet entry.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Container follows the same layout as Sheet but has its own generic type and
                ' graphic extractor, and a shorter feature list.
                .Key = "QlikSense_Stock_Container_V0001"
                .Name = "Container"
                ' This pattern matches only the exact string container. For example,
                ' sn-layout-container does not match, because ^ requires the string to start with
                ' container.
                .Pattern = "^container$"
                ' Generic type used only by this entry. The layout and tabbed containers below
                ' each have their own.
                .GenericObjectTypeName = "QsContainer"
                ' Dedicated container graphic extractor, with the same single option string as
                ' every other Graphic facility.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseContainerGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' Only SupportsVisitorUrl and HasTitle are set here.
                ' SupportsSimpleGraphicExtraction is missing, as it is for the other two container
                ' kinds. Like every entry without a DataTable facility, this one has no
                ' HasHideableLegend.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' The layout and tabbed containers have keys and generic types separate from the
                ' plain container, although all three have the same feature flags and the same
                ' report element types.
                .Key = "QlikSense_Stock_LayoutContainer_V0001"
                .Name = "Layout Container"
                ' Only the start is anchored here. Any type string that begins with
                ' sn-layout-container matches, so both sn-layout-container and
                ' sn-layout-container2 select this entry. All other entries except the tabbed
                ' container require the whole string to match.
                .Pattern = "^sn-layout-container"
                .GenericObjectTypeName = "QsLayoutContainer"
                ' The only difference in extraction setup among the three container kinds is the
                ' graphic extractor name. Option strings and element types are the same.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseLayoutContainerGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_TabContainer_V0001"
                .Name = "Tab Container"
                ' This pattern is also anchored only at the start. A string such as
                ' sn-tabbed-container-x matches, but one with any text before sn-tabbed-container
                ' does not.
                .Pattern = "^sn-tabbed-container"
                .GenericObjectTypeName = "QsTabContainer"
                ' Tabbed container graphic extractor. No DataTable facility is registered, so the
                ' only element type listed is ChartReportElement.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseTabContainerGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' The same two feature flags as the other container entries.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Map, Filter Pane, Gauge, KPI and Text-Image are the QsVisualization entries that
                ' register no DataTable facility, so they feed ChartReportElement only.
                .Key = "QlikSense_Stock_Map_V0001"
                .Name = "Map"
                .Pattern = "^map$"
                ' 28 of the 38 entries name QsVisualization, so a change to how that generic type
                ' is handled reaches all of them at once.
                .GenericObjectTypeName = "QsVisualization"
                ' Default graphic extractor with only the network request option. The static image
                ' check is added only on Text-Image and KPI.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' Map has SupportsVisitorUrl, SupportsSimpleGraphicExtraction and HasTitle. Filter
                ' Pane, Gauge, KPI and Text-Image have exactly these three flags as well.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Filter Pane matches Map in every field except Key, Name and Pattern.
                .Key = "QlikSense_Stock_FilterPane_V0001"
                .Name = "Filter Pane"
                ' Exact match only, so the string filter-pane would not select this entry.
                .Pattern = "^filterpane$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Table is the first entry with two extraction facilities, one Graphic and one
                ' DataTable, and so it lists both report element types.
                .Key = "QlikSense_Stock_Table_V0001"
                .Name = "Table"
                .Pattern = "^table$"
                ' QsTable takes this entry out of the shared QsVisualization type, and it comes
                ' with a dedicated data table extractor.
                .GenericObjectTypeName = "QsTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Every DataTable facility in the list passes an empty option array. Only Graphic
                ' and String facilities carry option strings.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseTableDataTableExtractor", {}))
                ' Every entry with two element types lists ChartReportElement first and
                ' TableReportElement second.
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' Table provides both row heights and column widths, as do Visualization Bundle
                ' Pivot Table and Straight Table. Pivot Table provides only row heights, and P&L
                ' Pivot provides only column widths.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                ' HasHideableLegend is set on exactly the entries that register a DataTable
                ' facility, including this one.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
                ' ProvidesGrandTotals is set only on Table and Pivot Table.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Pivot Table and Visualization Bundle Pivot Table are separate entries, each with
                ' its own generic type and data table extractor.
                .Key = "QlikSense_Stock_PivotTable_V0001"
                .Name = "Pivot Table"
                ' Anchoring keeps the two pivot entries apart. The string sn-pivot-table fails
                ' ^pivot-table$ because it does not begin with pivot-table, and pivot-table fails
                ' ^sn-pivot-table$.
                .Pattern = "^pivot-table$"
                .GenericObjectTypeName = "QsPivotTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Dedicated pivot data table extractor, different from both the default extractor
                ' and the sn-pivot-table extractor.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSensePivotTableDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' Pivot Table provides row heights but not column widths, and it accepts data
                ' table pivot settings.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                ' SupportsIndentedRowsPivoting is set only on the two pivot table entries.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesGrandTotals))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_SnPivotTable_V0001"
                ' This entry has the pivot flags of Pivot Table plus ProvidesColumnWidths, but it
                ' does not provide grand totals.
                .Name = "Visualization Bundle Pivot Table"
                .Pattern = "^sn-pivot-table$"
                .GenericObjectTypeName = "QsSnPivotTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Each of the two pivot table variants has its own DataTable extractor, so changes
                ' to one do not reach the other.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseSnPivotTableDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Bar Chart uses QsVisualization, both default extractors, both element types, and
                ' the flags for visitor URL, simple graphic extraction, title and legend. Twenty
                ' of the later entries repeat this set with only Key, Name and Pattern changed.
                .Key = "QlikSense_Stock_BarChart_V0001"
                .Name = "Bar Chart"
                .Pattern = "^barchart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' QlikSenseDefaultDataTableExtractor serves every DataTable facility except those
                ' of Table, the two pivot tables, P&L Pivot and Straight Table.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Gauge has no DataTable facility and no legend flag, so it feeds only the chart
                ' element.
                .Key = "QlikSense_Stock_Gauge_V0001"
                .Name = "Gauge"
                .Pattern = "^gauge$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Text-Image is the only entry with a String facility, so it is the only one whose
                ' extraction produces text output.
                .Key = "QlikSense_Stock_TextImage_V0001"
                .Name = "Text-Image"
                .Pattern = "^text-image$"
                .GenericObjectTypeName = "QsVisualization"
                ' CheckForStaticImage=True appears here and on the KPI graphic facility only. Each
                ' option is a separate Name=Value element of the array, so a new option needs its
                ' own element rather than being joined onto an existing string.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True", "CheckForStaticImage=True"}))
                ' The String facility uses QlikSenseTextImageTextExtractor with the same two
                ' options as the Graphic facility. The element types below still list only
                ' ChartReportElement.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("String", "QlikSenseTextImageTextExtractor", {"CheckForResolvedNetworkRequests=True", "CheckForStaticImage=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' KPI has only a Graphic facility, which carries the static image option. Unlike
                ' Multi KPI further down, it has no DataTable facility and no legend flag.
                .Key = "QlikSense_Stock_KPI_V0001"
                .Name = "KPI"
                .Pattern = "^kpi$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True", "CheckForStaticImage=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
            End With

            'CARTESIAN
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' From here on, the section comments group entries by chart family. The grouping
                ' does not change anything, because blocks are simply appended in order.
                .Key = "QlikSense_Stock_Scatterplot_V0001"
                .Name = "Scatterplot"
                ' Exact match on scatterplot. Like most of the following chart entries, it follows
                ' the Bar Chart set of extractors and flags.
                .Pattern = "^scatterplot$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Box Plot differs from the Bar Chart set only by its QsBoxPlot generic type. Both
                ' of its extractors are still the default ones.
                .Key = "QlikSense_Stock_Boxplot_V0001"
                .Name = "Box Plot"
                .Pattern = "^boxplot$"
                ' Generic type used only by Box Plot.
                .GenericObjectTypeName = "QsBoxPlot"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'TREE
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_Treemap_V0001"
                .Name = "Treemap"
                ' Exact match on treemap. The extractors, element types and flags are the Bar
                ' Chart set.
                .Pattern = "^treemap$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'PIE
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_PieChart_V0001"
                .Name = "Pie Chart"
                ' Exact match on piechart, with the Bar Chart set of extractors and flags.
                .Pattern = "^piechart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'LINES
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_LineChart_V0001"
                .Name = "Line Chart"
                ' Exact match on linechart, with the Bar Chart set of extractors and flags.
                .Pattern = "^linechart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'AREA
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_ComboChart_V0001"
                .Name = "Combo Chart"
                ' Exact match on combochart, with the Bar Chart set of extractors and flags.
                .Pattern = "^combochart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_Histogram_V0001"
                .Name = "Histogram"
                ' Exact match on histogram, with the Bar Chart set of extractors and flags.
                .Pattern = "^histogram$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'COMBI / DISTRIBUTION
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_DistributionPlot_V0001"
                .Name = "Distribution Plot"
                ' Exact match on distributionplot, with the Bar Chart set of extractors and flags.
                .Pattern = "^distributionplot$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'WATERFALL
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_WaterfallChart_V0001"
                .Name = "Waterfall Chart"
                ' Waterfall Chart matches waterfallchart, and Variance Waterfall Chart below
                ' matches qlik-variance-waterfall. The two entries therefore never match the same
                ' string.
                .Pattern = "^waterfallchart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_VarianceWaterfallChart_V0001"
                .Name = "Variance Waterfall Chart"
                ' Eleven patterns from here on start with qlik-: variance waterfall, bar-plus,
                ' bullet, funnel, radar, network, multi KPI, Sankey, heatmap, word cloud and smart
                ' pivot. Mekko Chart, Org Chart, Grid Chart and Straight Table among them do not
                ' use that prefix.
                .Pattern = "^qlik-variance-waterfall$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_BarAndAreaChart_V0001"
                .Name = "Bar & Area Chart"
                ' Exact match on qlik-barplus-chart. The Name Bar & Area Chart differs from the
                ' pattern text, so a lookup by type string must use Pattern, not Name.
                .Pattern = "^qlik-barplus-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'BULLET
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_BulletChart_V0001"
                .Name = "Bullet Chart"
                ' This first bullet chart entry matches qlik-bullet-chart exactly.
                .Pattern = "^qlik-bullet-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' This entry has the same Name, Bullet Chart, as the previous one. The key part
                ' BulletChartV2 and the pattern bulletchart, compared with qlik-bullet-chart, are
                ' what tell the two apart.
                .Key = "QlikSense_Stock_BulletChartV2_V0001"
                .Name = "Bullet Chart"
                .Pattern = "^bulletchart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'FUNNEL
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_FunnelChart_V0001"
                .Name = "Funnel Chart"
                ' Exact match on qlik-funnel-chart-ext, including the trailing -ext.
                .Pattern = "^qlik-funnel-chart-ext$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'RADAR
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_RadarChart_V0001"
                .Name = "Radar Chart"
                ' Exact match on qlik-radar-chart, with the Bar Chart set of extractors and flags.
                .Pattern = "^qlik-radar-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'NETWORK
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Network Chart is the only entry without SupportsVisitorUrl. Apart from the three
                ' container entries, it is the only one without SupportsSimpleGraphicExtraction.
                ' It still has DataTable extraction, a title and a legend flag.
                .Key = "QlikSense_Stock_NetworkChart_V0001"
                .Name = "Network Chart"
                .Pattern = "^qlik-network-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'MULTIKPI
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Unlike KPI, Multi KPI registers a DataTable facility and a legend flag, and its
                ' Graphic facility has no static image option.
                .Key = "QlikSense_Stock_MultiKpi_V0001"
                .Name = "Multi KPI"
                .Pattern = "^qlik-multi-kpi$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'OTHERS
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Mekko Chart matches the unprefixed string mekkochart, unlike the qlik- entries
                ' around it.
                .Key = "QlikSense_Stock_MekkoChart_V0001"
                .Name = "Mekko Chart"
                .Pattern = "^mekkochart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_SankeyChart_V0001"
                .Name = "Sankey Chart"
                ' Exact match on qlik-sankey-chart-ext, including the trailing -ext.
                .Pattern = "^qlik-sankey-chart-ext$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_HeatmapChart_V0001"
                .Name = "Heatmap Chart"
                ' Exact match on qlik-heatmap-chart, with the Bar Chart set of extractors and
                ' flags.
                .Pattern = "^qlik-heatmap-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'ORGCHART
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_OrgChart_V0001"
                .Name = "Org Chart"
                ' Org Chart and Grid Chart are the sn- entries that keep QsVisualization and the
                ' default extractors. The other sn- entries each name their own generic type.
                .Pattern = "^sn-org-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            'WORDCLOUD
            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_WordCloud_V0001"
                .Name = "Word Cloud Chart"
                ' Exact match on qlik-word-cloud, with the Bar Chart set of extractors and flags.
                .Pattern = "^qlik-word-cloud$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' P&L Pivot matches qlik-smart-pivot and pairs the QsPAndLTable generic type with
                ' its own data table extractor.
                .Key = "QlikSense_Stock_PnLPivot_V0001"
                .Name = "P&L Pivot"
                .Pattern = "^qlik-smart-pivot$"
                .GenericObjectTypeName = "QsPAndLTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Dedicated P&L table extractor, separate from the pivot table extractors even
                ' though the entry is named a pivot.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSensePAndLTableDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' P&L Pivot provides column widths but not row heights, and it neither accepts
                ' pivot settings nor provides grand totals.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                .Key = "QlikSense_Stock_GridChart_V0001"
                .Name = "Grid Chart"
                ' Exact match on sn-grid-chart.
                .Pattern = "^sn-grid-chart$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' Grid Chart accepts data table pivot settings while using the default data table
                ' extractor. No other entry combines that flag with the default extractor.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With

            ots.Add(New QlikSenseDatasourceObjectType)
            With ots.Last
                ' Straight Table matches sn-table exactly, while ^table$ above matches table, so
                ' the two entries never compete. Each has its own generic type and data table
                ' extractor.
                .Key = "QlikSense_Stock_StraightTable_V0001"
                .Name = "Straight Table"
                .Pattern = "^sn-table$"
                .GenericObjectTypeName = "QsStraightTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Dedicated straight table extractor, separate from the Table entry's extractor.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseStraightTableDataTableExtractor", {}))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsVisitorUrl))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
                ' Straight Table provides both row heights and column widths, but unlike Table it
                ' does not provide grand totals.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableLegend))
            End With
            ' Returns the list object itself rather than a copy. The declared IEnumerable type
            ' limits what callers see but does not make the list read-only.
            Return ots
        End Function
    End Class
End Namespace
