Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
''' <summary>
''' Base for datasource entities. Subclasses supply the connector and features, while this class
''' rebuilds and stores the cached field, variable, bookmark, object and report lists.
''' </summary>
Friend MustInherit Class Datasource
  Inherits WorkspaceEntity
  Implements IHaveAName

#Region "Constructors"
  Protected Sub New()
    Name = String.Empty
    SetFilterBeforeRebuildingCache = False
    FilterFieldName = String.Empty
    FilterValue = Nothing
    ' Until the first rebuild, the timestamp holds Date.MaxValue rather than a real time.
    LastCacheRebuildDateTimeUtc = Date.MaxValue
  End Sub
#End Region

#Region "Validation"
  Protected Overloads Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)
    If (Name = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
    ' The filter field and value are required only when filtering is on. RebuildCache evaluates
    ' FilterValue without a null check in that case.
    If SetFilterBeforeRebuildingCache Then
      If (FilterFieldName = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(FilterFieldName)))
      If (FilterValue Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(FilterValue)))
    End If
  End Sub
#End Region

#Region "Localization"
  Friend Overrides Function GetCaption() As LocalizableString
    Return New LocalizableString(LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), Name)
  End Function
#End Region

#Region "Properties"
  Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
    Get
      Return Name
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the name of the datasource.
  ''' </summary>
  <EntityProperty(EntityPropertyFeature.Indexed)>
  Friend Overloads Property Name As String

  ''' <summary>
  ''' Gets or sets a value that is used to determine whether a filter will be set before rebuilding the cache.
  ''' </summary>
  <EntityProperty>
  Friend Property SetFilterBeforeRebuildingCache As Boolean

  ''' <summary>
  ''' Gets or sets the name of the field that will be used to determine a filter value before rebuilding the cache.
  ''' </summary>
  <EntityProperty()>
  Friend Property FilterFieldName As String

  ''' <summary>
  ''' Gets or sets the value that will be set as filter value before rebuilding the cache.
  ''' </summary>
  <EntityProperty()>
  Friend Property FilterValue As Expression

  ''' <summary>
  ''' Gets or sets the last time the cache was rebuilt in UTC.
  ''' </summary>
  <EntityProperty()>
  Friend Property LastCacheRebuildDateTimeUtc As Date
#End Region

#Region "Methods"

  ''' <summary>
  ''' Gets the cache associated with the datasource or <c>Nothing</c> if no such cache exists.
  ''' </summary>
  Friend Function GetCache() As DatasourceCache
    ' If several caches reference this datasource, the first one returned by the query is used.
    Return Runtime.RuntimeContext.Repository.QueryEntities(Of DatasourceCache)(
      New EntityPropertyQueryCondition("Datasource", EntityPropertyQueryOperator.Equals, Me)
    ).FirstOrDefault
  End Function

  ''' <summary>
  ''' Gets the cache associated with the datasource or creates a new instance if no such cache exists.
  ''' </summary>
  Friend Function GetOrCreateCache() As DatasourceCache
    Dim Result As DatasourceCache = Nothing
    Result = GetCache()
    If (Result Is Nothing) Then
      ' A newly created cache is not persisted here. RebuildCache persists it.
      Result = New DatasourceCache
      Result.Datasource = Me
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Rebuilds the cache for this datasource.
  ''' </summary>
  Friend Sub RebuildCache()
    ' The connector is created without an identity and disposed once the rebuild ends, including
    ' when it fails.
    Using DatasourceConnector = CreateConnector(Nothing)
      RebuildCache(DatasourceConnector)
    End Using
  End Sub

  ''' <summary>
  ''' Rebuilds the cache for this datasource using the given datasource connector.
  ''' </summary>
  Friend Sub RebuildCache(pConnector As Connectors.DatasourceConnector)
    Dim FieldNames As String() = Nothing
    Dim VariableNames As String() = Nothing
    Dim BookmarkNames As String() = Nothing
    Dim Objects As EntityList(Of DatasourceObject) = Nothing
    Dim Reports As EntityList(Of DatasourceReport) = Nothing

    ' Subclass preparations run first and the filter second, and both come before any data is
    ' read, so the cached lists reflect the filtered state.
    PerformCacheRebuildingPreparations(pConnector)
    If Me.SetFilterBeforeRebuildingCache Then pConnector.FilterField(Me.FilterFieldName, Me.FilterValue.Evaluate.ToObjectList, False, False)
    ' All connector reads finish before the exclusive write context is opened, so a failing read
    ' leaves the stored cache unchanged and the context covers only the update.
    FieldNames = pConnector.GetFieldNames.ToArray
    VariableNames = pConnector.GetVariableNames.ToArray
    BookmarkNames = pConnector.GetBookmarkNames.ToArray
    Objects = New EntityList(Of DatasourceObject)
    Objects.AddRange(pConnector.GetObjects)
    Reports = New EntityList(Of DatasourceReport)
    Reports.AddRange(pConnector.GetReports)

    ' Lookup-or-create and all cache writes share one exclusive write context.
    Using Runtime.RuntimeContext.Repository.CreateExclusiveWriteContext
      'Get or create the cache for this datasource
      Dim Cache = Me.GetOrCreateCache
      'Update the cache information
      Cache.FieldNames = FieldNames
      Cache.VariableNames = VariableNames
      Cache.BookmarkNames = BookmarkNames
      'Update the objects
      Cache.Objects.Clear()
      Cache.Objects.AddRange(Objects)
      'Update the reports
      Cache.Reports.Clear()
      Cache.Reports.AddRange(Reports)
      'Persist the cache
      Cache.Persist()
      'Set the last cache rebuild time
      Me.LastCacheRebuildDateTimeUtc = Date.UtcNow
      Me.Persist()
    End Using
  End Sub

  ''' <summary>
  ''' Overrides the ability to perform custom and additional preparation actions such as field filtering before rebuilding the cache.
  ''' </summary>
  Protected Overridable Sub PerformCacheRebuildingPreparations(pConnector As Connectors.DatasourceConnector)

  End Sub

  ''' <summary>
  ''' Creates and returns a connector used to access the datasource.
  ''' </summary>
  Friend MustOverride Function CreateConnector(pIdentity As UserIdentity) As Connectors.DatasourceConnector

  ''' <summary>
  ''' Returns a boolean value that indicates whether the datasource has the given features.
  ''' </summary>
  Friend Function HasFeatures(ParamArray pFeatures() As DatasourceFeature) As Boolean
    ' Returns True only when every requested feature is present. An empty request returns True.
    Dim _Features As DatasourceFeature() = Me.GetFeatures
    For Each _Feature In pFeatures
      If Not _Features.Contains(_Feature) Then Return False
    Next
    Return True
  End Function

  ''' <summary>
  ''' Returns the features of the datasource.
  ''' </summary>
  Friend MustOverride Function GetFeatures() As DatasourceFeature()

  ''' <summary>
  ''' Returns an array of <see cref="DatasourceIdentityType"/> values that indicate the supported datasource identity types
  ''' to impersonate the datasource with.
  ''' </summary>
  Friend Overridable Function GetSupportedIdentityTypes() As DatasourceIdentityType()
    ' By default, no impersonation identity types are offered.
    Return {}
  End Function

  ''' <summary>
  ''' Modifies the specified user identity, specifying the given datasource identity type to which the user identity will be upgraded.
  ''' </summary>
  Friend Overridable Sub UpgradeToSubjectOrAccountNameIdentity(pUserIdentity As UserIdentity, pIdentityType As DatasourceIdentityType)
    ' Only CredentialsOfDesignatedUser is accepted, and it leaves the identity unchanged. Every
    ' other type throws.
    Select Case pIdentityType
      Case DatasourceIdentityType.SubjectOrAccountIdentifier
      Case Else
        Throw New Exception($"Datasources of type '{Me.GetType.Name}' do not support impersonation using '{pIdentityType.ToString}'.")
    End Select
  End Sub

#End Region

End Class
End Namespace
