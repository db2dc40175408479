''' <summary>
''' Defines three entity types. Two of them point at a datasource item through a datasource Guid
''' plus a string key, either an object id or a field name. The third pairs a datasource with a
''' read-only collection of filters.
''' </summary>
Public Class DatasourceObjectReferenceStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceId As Guid = Guid.Empty
  <InteropStructureProperty(False)>
  Public Property ObjectId As String = String.Empty


End Class

Public Class DatasourceFieldReferenceStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceId As Guid = Guid.Empty
  <InteropStructureProperty(False)>
  Public Property FieldName As String = String.Empty

  ''' <summary>
  ''' Must be declared explicitly, because adding the two-argument constructor removes the implicit
  ''' parameterless one. It keeps the defaults of Guid.Empty and an empty field name.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Sets both keys in one call, for example New DatasourceFieldReferenceStructure(id, "Amount").
  ''' </summary>
  Public Sub New(pDatasourceId As Guid, pFieldName As String)
    DatasourceId = pDatasourceId
    FieldName = pFieldName
  End Sub

End Class

Public Class DatasourceFilterCollectionStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property Datasource As DatasourceStructure = Nothing

  <InteropStructureProperty(False)>
  Public ReadOnly Property Filters As New InteropStructureCollection(Of FilterStructure)

End Class
