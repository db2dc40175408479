Namespace Connectors.QlikView
    ''' <summary>
    ''' Supplies the fixed set of QlikView object kinds. Each call creates new entity instances, so
    ''' entries returned by one call are never the same objects as those from another call.
    ''' </summary>
    Friend Class QlikViewDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider

        ''' <summary>
        ''' Returns the stock kinds typed as the base entity. AddRange accepts the QlikView-specific
        ''' sequence directly because IEnumerable(Of T) is covariant, so no cast or conversion step
        ''' is needed.
        ''' </summary>
        Friend Overrides Function GetObjectTypes() As IEnumerable(Of Persistency.Entities.DatasourceObjectType)
            Dim objectTypes As New List(Of Persistency.Entities.DatasourceObjectType)

            objectTypes.AddRange(GetStockObjectTypes())

            ' The list returned here keeps the order in which GetStockObjectTypes added its
            ' entries.
            Return objectTypes
        End Function

        ''' <summary>
        ''' Builds the stock QlikView kinds. The returned order follows the order of the Add calls
        ''' below, so reordering the blocks reorders the result.
        ''' </summary>
        Private Function GetStockObjectTypes() As IEnumerable(Of Persistency.Entities.QlikViewDatasourceObjectType)
            Dim objectTypes As New List(Of Persistency.Entities.QlikViewDatasourceObjectType)

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_Sheet_V0001"
                ' Sheet is the only kind with a negative ObjectType (-1). It is also the only kind
                ' that uses QlikViewSheetGraphicExtractor. Every other graphic-capable kind uses
                ' QlikViewDefaultGraphicExtractor.
                .Name = "Sheet"

                'Define the QlikView id
                .ObjectType = -1

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewSheetGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            ' With objectTypes.Last() binds to whichever entry was added most recently. Each Add
            ' must therefore sit directly before its own With block. An extra Add placed in
            ' between would make the block configure the wrong entry.
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_TextObject_V0001"
                ' Text Object offers Filtering but not Sorting, unlike the table and chart kinds
                ' below. Like Sheet, it can only be extracted as a graphic.
                .Name = "Text Object"

                'Define the QlikView id
                .ObjectType = 6

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_TableBox_V0001"
                ' Keys are distinct across all entries and follow the pattern
                ' QlikView_Stock_<Kind>_V0001. Name is only display text, so it can change without
                ' the key changing.
                .Name = "Table Box"

                'Define the QlikView id
                .ObjectType = 4

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))
                ' Only the three table kinds (Table Box, Pivot Table, Straight Table) add a
                ' DataTable extractor. They are also the only kinds that list TableReportElement,
                ' so the extractor list and the report element list should stay in step.
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("DataTable", "QlikViewDefaultDataTableExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement", "TableReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                ' ColumnVisibility and Downsampling appear only on the three table kinds. None of
                ' the graphic-only kinds lists them.
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_PivotTable_V0001"
                .Name = "Pivot Table"

                'Define the QlikView id
                .ObjectType = 10

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("DataTable", "QlikViewDefaultDataTableExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement", "TableReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                ' Pivot Table lists Pivoting and ExpandCollapse. It is the only kind here that
                ' offers ExpandCollapse.
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_StraightTable_V0001"
                .Name = "Straight Table"

                'Define the QlikView id
                .ObjectType = 11

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("DataTable", "QlikViewDefaultDataTableExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement", "TableReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                ' Straight Table lists Pivoting but not ExpandCollapse. Table Box lists neither.
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.ProvidesColumnWidths))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSimpleGraphicExtraction))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_BarChart_V0001"
                ' Every chart entry from Bar Chart through Funnel Chart has the same shape:
                ' Graphic extraction only, ChartReportElement only, and the features Sorting and
                ' Filtering. Only the key, name and ObjectType differ between them, so a new chart
                ' kind can copy one of these blocks and change those three values.
                .Name = "Bar Chart"

                'Define the QlikView id
                .ObjectType = 12

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                ' Sorting is listed before Filtering in each chart block. The features of an entry
                ' are kept in the order they are added.
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_PieChart_V0001"
                .Name = "Pie Chart"

                'Define the QlikView id
                .ObjectType = 13

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_ScatterChart_V0001"
                .Name = "Scatter Chart"

                'Define the QlikView id
                .ObjectType = 14

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_LineChart_V0001"
                .Name = "Line Chart"

                'Define the QlikView id
                .ObjectType = 15

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_ComboChart_V0001"
                .Name = "Combo Chart"

                'Define the QlikView id
                .ObjectType = 16

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_GridChart_V0001"
                .Name = "Grid Chart"

                'Define the QlikView id
                .ObjectType = 20

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_RadarChart_V0001"
                .Name = "Radar Chart"

                'Define the QlikView id
                .ObjectType = 21

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_GaugeChart_V0001"
                .Name = "Gauge Chart"

                'Define the QlikView id
                .ObjectType = 22

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_BlockChart_V0001"
                .Name = "Block Chart"

                'Define the QlikView id
                .ObjectType = 27

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_FunnelChart_V0001"
                .Name = "Funnel Chart"

                'Define the QlikView id
                .ObjectType = 28

                'Define the Extraction Facilities
                .ExtractionFacilities.Add(New Persistency.Entities.DatasourceObjectTypeExtractionFacility("Graphic", "QlikViewDefaultGraphicExtractor"))

                'Define the associated Report Element Types
                .VisualizationReportElementTypeNames = New String() {"ChartReportElement"}

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsSorting))
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            'Start a new DatasourceObjectType
            objectTypes.Add(New Persistency.Entities.QlikViewDatasourceObjectType())
            With objectTypes.Last()
                'Define the key
                .Key = "QlikView_Stock_Button_V0001"
                ' Button adds no extraction facility and does not set
                ' VisualizationReportElementTypeNames. Its only feature is PerCommand, so it
                ' offers none of the Graphic or DataTable extraction that the other kinds define.
                .Name = "Button"

                'Define the QlikView id
                .ObjectType = 5

                'Define the features
                .Features.Add(New Persistency.Entities.DatasourceObjectTypeFeature(Persistency.Entities.DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.SupportsClicking))
            End With

            ' The list is typed as the QlikView-specific entity, so the QlikView-only property
            ' ObjectType stays reachable until the caller widens it to the base type.
            Return objectTypes
        End Function

    End Class
End Namespace
