''' <summary>
''' A subscription whose documents are specified from a datasource object. Its custom filters and
''' variable values are optional and start as Nothing.
''' </summary>
Public Class DatasourceObjectSubscriptionStructure
  Inherits SubscriptionStructure

  <InteropStructureProperty(False)>
  Public Property Specification As CreateReportDocumentFromDatasourceObjectSpecificationStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomFilters As DatasourceFilterCollectionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomVariableValues As DatasourceVariableValueCollectionStructure = Nothing

End Class
