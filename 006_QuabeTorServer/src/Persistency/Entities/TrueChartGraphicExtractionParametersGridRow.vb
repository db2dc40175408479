' Persisted grid row entity whose only state is its list of cell entities, stored as child
' entities.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
 Friend Class TrueChartGraphicExtractionParametersGridRow
  Inherits ComponentEntity


  <ChildEntityList()>
  Friend ReadOnly Property Cells As New EntityList(Of TrueChartGraphicExtractionParametersGridCell)

 End Class
End Namespace
