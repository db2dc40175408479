' Builds the catalogue of Qlik Sense object types that fall outside the standard chart families,
' so that objects whose type name matches an entry's Pattern can be given a key, display name,
' extractors, report element types and feature flags. Each call creates a new list and fills it
' one entry at a time: it appends a fresh QlikSenseDatasourceObjectType and then configures it
' through result.Last before the next append. Most entries share one shape: the generic
' "QsVisualization" type, one "Graphic" facility using the default graphic extractor,
' "ChartReportElement" only, and the same three features. A few entries differ by adding a
' "DataTable" facility, using a dedicated extractor, or carrying fewer or extra features.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense
    Partial Friend Class QlikSenseDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider

        ''' <summary>
        ''' Holds no state between calls, so two calls return separate lists of separate descriptor
        ''' objects. Entries are appended in source order and that order is kept in the returned
        ''' sequence.
        ''' </summary>
        Private Function GetVariousObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)

            ' A List is used because each block reaches its new entry through Last right after
            ' Add; the list is then handed back typed only as IEnumerable.
            Dim result As New List(Of QlikSenseDatasourceObjectType)

            ' Every block relies on this pairing. Last refers to the element appended on the line
            ' above, so if an Add is removed or moved below its With, that With block silently
            ' overwrites the previous entry instead.
            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                ' Each Key here combines the "QlikSense_Various_" prefix, an object name and a
                ' "_V0001" suffix, and no two entries in this method share a Key.
                .Key = "QlikSense_Various_SwrMediabox_V0001"
                .Name = "SWR Mediabox"
                ' The ^ and $ anchors mean only the whole text "swr-mediabox" matches; the hyphen
                ' is literal because it is outside a character class.
                .Pattern = "^swr-mediabox$"
                .GenericObjectTypeName = "QsVisualization"
                ' The third argument is a string array of name=value settings, here the single
                ' setting CheckForResolvedNetworkRequests=True. Every entry that uses
                ' QlikSenseDefaultGraphicExtractor passes the same setting.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Only a chart element is offered, matching the single Graphic facility; entries
                ' that also add a DataTable facility list "TableReportElement" as well.
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' These three features (simple table extraction, column widths and a hideable
                ' title) form the standard set that most entries in this method carry.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_KpiSummary_V0001"
                .Name = "KPI Summary"
                ' The underscore is a regex literal, so the pattern matches exactly "kpi_summary"
                ' and nothing longer.
                .Pattern = "^kpi_summary$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_SimpleKpi_V0001"
                .Name = "Simple KPI"
                ' The pattern spells out the mixed-case name "qsSimpleKPI" exactly; any
                ' case-insensitive matching would depend on options applied where Pattern is used.
                .Pattern = "^qsSimpleKPI$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_CircularGauge_V0001"
                .Name = "Circular Gauge"
                ' This is an exact, anchored match on "circularGauge"; neither the Key nor the
                ' Name is used for matching.
                .Pattern = "^circularGauge$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_TransposedTable_V0001"
                .Name = "Transposed Table"
                .Pattern = "^TransposedTable$"
                ' This is the only entry here whose GenericObjectTypeName is not
                ' "QsVisualization". That lets code that groups by generic type treat it
                ' separately from the plain visualizations.
                .GenericObjectTypeName = "QsTransposedTable"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' The second facility is for tabular output and names a dedicated extractor with
                ' no settings array. That differs from the graphic facility above, which passes
                ' CheckForResolvedNetworkRequests.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseTransposedTableDataTableExtractor"))
                ' Both element types are listed because the entry offers a Graphic facility and a
                ' DataTable facility.
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                ' SupportsInitialization is added only to this entry in this method.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsInitialization))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_MGOImageGridV3_V0001"
                .Name = "MGO Image Grid"
                ' The pattern uses a lowercase "v3" although the Key uses "V3"; only the Pattern
                ' text decides which objects match.
                .Pattern = "^MGOImageGridv3$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_Mekaarogram_V0001"
                .Name = "Mekaarogram"
                ' Another exact anchored match; the Name shown to users is the same word with
                ' different capitalisation.
                .Pattern = "^mekaarogram$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_HighDensityScatter_V0001"
                .Name = "High Density Scatter"
                ' This is an exact match on the mixed-case name "HighDensityScatter".
                .Pattern = "^HighDensityScatter$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_SenseColorableSankey_V0001"
                .Name = "Colorable Sankey"
                ' The pattern is the full type name "SenseColorableSankey", while the display Name
                ' drops the "Sense" prefix.
                .Pattern = "^SenseColorableSankey$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' This is the same single-element array as the other chart-only entries, only
                ' split across two lines.
                .VisualizationReportElementTypeNames = {
                "ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_Traymap_V0001"
                .Name = "Traymap"
                ' The matched text "plotly_template" does not appear in the Key or the Name, so
                ' this entry is only found through that exact type name.
                .Pattern = "^plotly_template$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                ' This entry carries only the hideable-title feature, with no simple table
                ' extraction or column widths, although it keeps the same Graphic extractor as its
                ' neighbours.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_SvgReader_V0001"
                .Name = "SVG Reader"
                ' This is an exact match on "svgReader" with a lowercase first letter.
                .Pattern = "^svgReader$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_AdvancedKpi_V0001"
                .Name = "Advanced KPI"
                ' The anchored pattern requires the hyphenated text "advanced-kpi" exactly, so a
                ' form such as "advanced_kpi" would not match.
                .Pattern = "^advanced-kpi$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {
                "ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_Dygraph_V0001"
                .Name = "Dygraph"
                ' The pattern text "qs-dygraphs" differs from the Key and Name, which both say
                ' Dygraph; only this anchored pattern decides the match.
                .Pattern = "^qs-dygraphs$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' Unlike the other two entries with a DataTable facility, this one uses the shared
                ' default data table extractor rather than a dedicated one.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_MoveXmAiAssistantV3_V0001"
                .Name = "moveXM AI Assistant (V3)"
                ' There is no $ anchor, so any type name that begins with this text matches,
                ' including longer names that continue after "-V3".
                .Pattern = "^moveXMAiAssistant-V3"
                .GenericObjectTypeName = "QsVisualization"
                ' This Graphic facility names its own extractor and passes no settings array. It
                ' is the only entry here that does not use QlikSenseDefaultGraphicExtractor for
                ' graphics.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseMoveXMAiAssistantV3GraphicExtractor"))
                .VisualizationReportElementTypeNames = {
                "ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                ' This entry offers simple table extraction and a hideable title but not
                ' ProvidesColumnWidths.
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_NlsGantt_V0001"
                .Name = "NLS Gantt"
                ' This is an exact anchored match on "NlsGantt" and uses the standard
                ' single-graphic shape.
                .Pattern = "^NlsGantt$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_MoveXmChart_V0001"
                .Name = "moveXM Chart"
                ' The trailing ".*" accepts any suffix, including an empty one, so every type name
                ' starting with "moveXM-chart-" maps to this single entry.
                .Pattern = "^moveXM-chart-.*"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                .VisualizationReportElementTypeNames = {"ChartReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            result.Add(New QlikSenseDatasourceObjectType)
            With result.Last
                .Key = "QlikSense_Various_InphinityFormsPlanning_V0001"
                .Name = "Inphinity Forms Planning"
                ' The matched text "forms-planning" is shorter than the Key, so only an object
                ' whose type is exactly that hyphenated name is covered.
                .Pattern = "^forms-planning$"
                .GenericObjectTypeName = "QsVisualization"
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", {"CheckForResolvedNetworkRequests=True"}))
                ' The tabular output for this entry comes from its own dedicated extractor, listed
                ' after the default graphic facility.
                .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseInphinityFormsDataTableExtractor"))
                .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleTableExtraction))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasHideableTitle))
            End With

            ' The caller receives all entries in the order they were appended above.
            Return result

        End Function

    End Class

End Namespace
