' Persisted layout options for pivoting a data table: whether left and top dimensions expand fully
' or to a given level, whether rows are indented, and whether repeated dimension cells are merged
' and how the merged cells are aligned.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
#Region "DataTablePivotSettings"

Friend Class DataTablePivotSettings

  Inherits ComponentEntity

#Region "Properties"

  <EntityProperty()>
  Friend Property ExpandAllLeftDimensions As Boolean = True
  ''' <summary>
  ''' Defaults to Integer.MinValue, and ExpandAllLeftDimensions defaults to True.
  ''' </summary>
  <EntityProperty()>
  Friend Property LeftDimensionExpansionLevel As Integer = Integer.MinValue
  <EntityProperty()>
  Friend Property ExpandAllTopDimensions As Boolean = True
  <EntityProperty()>
  Friend Property TopDimensionExpansionLevel As Integer = Integer.MinValue
  <EntityProperty()>
  Friend Property IndentRows As Boolean = False
  <EntityProperty()>
  Friend Property MergeLeftDimensions As Boolean = False
  ''' <summary>
  ''' Vertical alignment of merged left-dimension cells, paired with MergeLeftDimensions.
  ''' </summary>
  <EntityProperty()>
  Friend Property MergedLeftDimensionVerticalAlignment As VerticalContentAlignment = VerticalContentAlignment.Top
  <EntityProperty()>
  Friend Property MergeTopDimensions As Boolean = False
  ''' <summary>
  ''' Horizontal alignment of merged top-dimension cells, paired with MergeTopDimensions.
  ''' </summary>
  <EntityProperty()>
  Friend Property MergedTopDimensionHorizontalAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Left

#End Region

End Class

#End Region
End Namespace
