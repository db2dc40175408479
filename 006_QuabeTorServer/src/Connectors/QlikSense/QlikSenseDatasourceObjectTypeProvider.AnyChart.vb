' Builds the fixed catalogue of Qlik Sense object types for AnyChart and AnyGantt visualizations
' that this provider recognizes, as a list of ten descriptors. Each descriptor is created empty,
' appended to a local list, and then filled in through a With block on the list's final element.
' All ten share one generic type name, the same two extraction facilities, the same two report
' element type names and the same four features. They differ only in Key, Name and Pattern. The
' list is returned in the order the entries were added: seven AnyChart entries first, then three
' AnyGantt entries.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense

  Partial Friend Class QlikSenseDatasourceObjectTypeProvider

    Inherits DatasourceObjectTypeProvider

#Region " Other object types "

    ''' <summary>
    ''' Returns a new list on every call, so a caller that changes the returned entries or the
    ''' sequence does not affect later calls. Nothing is read from outside the method, and the
    ''' result never depends on input.
    ''' </summary>
    Private Function GetAnyChartObjectTypes() As IEnumerable(Of QlikSenseDatasourceObjectType)

      ' Local collection that accumulates the descriptors; it is handed back unchanged as the
      ' IEnumerable result.
      Dim c As New List(Of QlikSenseDatasourceObjectType)

      ' Pattern for every block: add a blank descriptor, then configure it through c.Last, which
      ' resolves to the element just added. The With target depends on this add-then-configure
      ' order. If an Add line were removed or moved below its With block, the assignments would
      ' overwrite the previously added descriptor instead of a new one.
      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        ' Keys follow a prefix, family, name and _V0001 suffix scheme. Each Key, Name and Pattern
        ' in this method is distinct. When copying a block to add a type, change all three, or two
        ' entries would end up with identical values.
        .Key = "QlikSense_AnyChart4X_Bullseye_V0001"
        .Name = "AnyChart Bullseye"
        ' Read as a regular expression, the ^ and $ anchors require the whole string to match.
        ' "anychart-4x-bullseye" matches, but "anychart-4x-bullseye-v2" or
        ' "my-anychart-4x-bullseye" do not. The hyphens are literal characters here.
        .Pattern = "^anychart-4x-bullseye$"
        ' Every entry in this method sets the same generic type name, so all ten types are grouped
        ' under one generic visualization category.
        .GenericObjectTypeName = "QsVisualization"
        ' The first argument is the facility kind and the second is the extractor name. The third
        ' is an option string in key=value form that is passed only to the Graphic facility; the
        ' DataTable facility on the next line is constructed without one.
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        ' Second facility, so each entry can yield both an image and tabular data. Graphic is
        ' always added first and DataTable second in every block, so anything that relies on
        ' facility order sees the same sequence for all ten types.
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        ' Assigns a fresh two-element array per entry instead of adding to an existing collection.
        ' A later block therefore never shares or mutates the array set here.
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        ' Four features are added in a fixed order in every block: row heights, title,
        ' indented-rows pivoting, column widths. The entries are all built on this one feature
        ' set, so a change meant for every type has to be repeated in all ten blocks.
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      ' Second entry; identical to the first apart from Key, Name and Pattern.
      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        .Key = "QlikSense_AnyChart4X_ComboChart_V0001"
        .Name = "AnyChart Combo Chart"
        .Pattern = "^anychart-4x-combo-chart$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        ' The Key's family segment, AnyChart4X, and the Pattern's prefix, anychart-4x-, stay
        ' aligned in each AnyChart block. Only the trailing name part changes from entry to entry.
        .Key = "QlikSense_AnyChart4X_CircularGauge_V0001"
        .Name = "AnyChart Circular Gauge"
        .Pattern = "^anychart-4x-circular-gauge$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        .Key = "QlikSense_AnyChart4X_Sunburst_V0001"
        .Name = "AnyChart Sunburst"
        .Pattern = "^anychart-4x-sunburst$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        ' Classic and Advanced waterfalls are kept as two separate types because their patterns
        ' end in different suffixes. Neither anchored pattern can match the other's string.
        .Key = "QlikSense_AnyChart4X_WaterfallClassic_V0001"
        .Name = "AnyChart Waterfall Classic"
        .Pattern = "^anychart-4x-waterfall-classic$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        ' Its Pattern ends in -advanced and is anchored, so it does not overlap the -classic entry
        ' above even though both share the anychart-4x-waterfall- prefix.
        .Key = "QlikSense_AnyChart4X_WaterfallAdvanced_V0001"
        .Name = "AnyChart Waterfall Advanced"
        .Pattern = "^anychart-4x-waterfall-advanced$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      ' Last AnyChart entry; the hyphenated pattern decomposition-tree corresponds to the
      ' camel-case DecompositionTree segment in the Key.
      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        .Key = "QlikSense_AnyChart4X_DecompositionTree_V0001"
        .Name = "AnyChart Decomposition Tree"
        .Pattern = "^anychart-4x-decomposition-tree$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      ' From here on the entries switch to the AnyGantt family. Their Keys use AnyGantt4X and
      ' their patterns start with anygantt-4x-, while every other setting stays the same as in the
      ' AnyChart blocks.
      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        ' Because the AnyGantt patterns start with anygantt rather than anychart, no AnyGantt
        ' pattern can match an AnyChart string, and the reverse also holds.
        .Key = "QlikSense_AnyGantt4X_Project_V0001"
        .Name = "AnyGantt Project"
        .Pattern = "^anygantt-4x-project$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        .Key = "QlikSense_AnyGantt4X_Resource_V0001"
        .Name = "AnyGantt Resource"
        .Pattern = "^anygantt-4x-resource$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      ' Tenth and final entry. The method adds no type after this one, so the returned sequence
      ' always has exactly ten elements.
      c.Add(New QlikSenseDatasourceObjectType())
      With c.Last
        .Key = "QlikSense_AnyGantt4X_Timeline_V0001"
        .Name = "AnyGantt Timeline"
        .Pattern = "^anygantt-4x-timeline$"
        .GenericObjectTypeName = "QsVisualization"
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("Graphic", "QlikSenseDefaultGraphicExtractor", "CheckForResolvedNetworkRequests=True"))
        .ExtractionFacilities.Add(New DatasourceObjectTypeExtractionFacility("DataTable", "QlikSenseDefaultDataTableExtractor"))
        .VisualizationReportElementTypeNames = {"ChartReportElement", "TableReportElement"}
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesRowHeights))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.HasTitle))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsIndentedRowsPivoting))
        .Features.Add(New DatasourceObjectTypeFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
      End With

      ' Returns the List itself typed as IEnumerable. A caller that casts it back can modify it,
      ' but the next call still builds a new list, so those changes never reach later callers.
      Return c

    End Function

#End Region

  End Class

End Namespace
