Namespace Persistency.Entities
''' <summary>
''' Datasource feature.
''' </summary>
''' <remarks></remarks>
Friend Enum DatasourceFeature As Byte

#Region "Values"

  ''' <summary>
  ''' Datasource accepts expressions.
  ''' </summary>
  ''' <remarks></remarks>
  Expressions

  ''' <summary>
  ''' Datasource holds theme information.
  ''' </summary>
  ''' <remarks></remarks>
  Themes

  ''' <summary>
  ''' Datasource can reload its data.
  ''' </summary>
  ''' <remarks></remarks>
  Reloading

  ''' <summary>
  ''' Datasource can save its data.
  ''' </summary>
  ''' <remarks></remarks>
  Saving

  ''' <summary>
  ''' Datasource can save its data to file.
  ''' </summary>
  ''' <remarks></remarks>
  SavingToFileSystem

  ''' <summary>
  ''' Datasource can save reduced data (from field filters) to file.
  ''' </summary>
  ''' <remarks></remarks>
  SavingReducedToFileSystem

  ''' <summary>
  ''' Datasource can use field selections for data reduction.
  ''' </summary>
  ''' <remarks></remarks>
  FieldFilterRestrictions

  ''' <summary>
  ''' Datasource can evaluate free form SQL expressions.
  ''' </summary>
  ''' <remarks></remarks>
  SqlQueries

  ''' <summary>
  ''' Datasource can evaluate free form Dax or Dmv expressions.
  ''' </summary>
  ''' <remarks></remarks>
  DaxOrDmvQueries

  ''' <summary>
  ''' Datasource can be impersonated (using integrated security).
  ''' </summary>
  ''' <remarks></remarks>
  Impersonation

  ''' <summary>
  ''' Datasource can return filterable content.
  ''' </summary>
  ''' <remarks></remarks>
  Filterable

#End Region

End Enum
End Namespace
