''' Features are functionality that some (but not all)
''' datasource object types support.
Public Class DatasourceObjectTypeFeatureStructure
  Inherits EntityStructure

  ''' <summary>
  ''' The enum is backed by Byte and numbered from 0 in declaration order, so each member's stored
  ''' value is its position; inserting or reordering members shifts the value of every member after
  ''' it.
  ''' </summary>
  Public Enum DatasourceObjectTypeFeatureType As Byte

    AcceptsDataTablePivotSettings = 0

    AcceptsDataTablePivotExpansionSettings

    SupportsIndentedRowsPivoting

    ProvidesColumnWidths

    ProvidesRowHeights

    ProvidesGrandTotals

    SupportsSimpleTableExtraction

    SupportsSimpleGraphicExtraction

    SupportsClicking

    HasHideableTitle

    HasHidetableLegend

    SupportsInitialization

    SupportsTrueChartSubChartExtraction

    HasTitle

    SupportsVisitorUrl

    SupportsTableDump

    SupportsSorting

  End Enum
  ''' <summary>
  ''' Defaults to the zero member, AcceptsDataTablePivotSettings.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property Type As DatasourceObjectTypeFeatureType = DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings
End Class
