' Persisted marker for a single capability of a datasource object type, chosen from
' DatasourceObjectTypeFeatureType; each capability takes its own entity.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
#Region "DatasourceObjectTypeFeature"

Friend Class DatasourceObjectTypeFeature

  Inherits ComponentEntity

#Region "DatasourceObjectTypeFeatureType"

  ''' <summary>
  ''' Backed by Byte, with implicit values counted from 0 in declaration order, so inserting or
  ''' reordering members shifts their numeric values.
  ''' </summary>
  Friend Enum DatasourceObjectTypeFeatureType As Byte

    AcceptsDataTablePivotSettings
    AcceptsDataTablePivotExpansionSettings
    SupportsIndentedRowsPivoting
    ProvidesColumnWidths
    ProvidesRowHeights
    ProvidesGrandTotals
    SupportsSimpleTableExtraction
    SupportsSimpleGraphicExtraction
    SupportsClicking
    HasHideableTitle
    HasHideableLegend
    SupportsInitialization
    SupportsTrueChartSubChartExtraction
    HasTitle
    SupportsVisitorUrl
    SupportsTableDump
    SupportsSorting

  End Enum

#End Region

#Region "Properties"

  ''' <summary>
  ''' Defaults to the first member, value 0, which the parameterless constructor leaves unchanged.
  ''' </summary>
  <EntityProperty()>
  Friend Property Type As DatasourceObjectTypeFeatureType = DatasourceObjectTypeFeatureType.AcceptsDataTablePivotSettings

#End Region

#Region "Constructors"

  Friend Sub New()

  End Sub

  Friend Sub New(pFeatureType As DatasourceObjectTypeFeatureType)

    Me.Type = pFeatureType

  End Sub

#End Region

End Class

#End Region
End Namespace
