''' <summary>
''' An action that holds child actions in a read-only collection created eagerly.
''' </summary>
Public Class ContainerActionStructure
  Inherits ActionStructure

  <InteropStructureProperty(False)>
  Public ReadOnly Property Actions As New InteropStructureCollection(Of ActionStructure)
End Class

''' <summary>
''' Abstract report that carries its own datasource and a report id expression, both Nothing until
''' set.
''' </summary>
Public MustInherit Class DatasourceEmbeddedReportStructure
  Inherits ReportStructure

  <InteropStructureProperty(False)>
  Public Property Datasource As DatasourceStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property ReportId As ExpressionStructure = Nothing

End Class
