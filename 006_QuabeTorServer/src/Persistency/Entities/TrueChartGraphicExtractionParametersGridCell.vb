' Persisted entity for one cell of a grid of graphic extraction parameters, holding an empty flag
' and a sub-chart identifier.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
 Friend Class TrueChartGraphicExtractionParametersGridCell
  Inherits ComponentEntity

  <EntityProperty()>
  Friend Property IsEmpty As Boolean = False

  <EntityProperty()>
  Friend Property SubChartId As String = String.Empty

 End Class
End Namespace
