' Reconciles the datasource object types declared in the running assembly with those stored in the
' three datasource configurations. Initialize finds every concrete DatasourceObjectTypeProvider by
' reflection and gathers their types by Key. The nested update-information class then compares
' each configuration's stored list against the discovered types of one exact runtime class. If any
' comparison finds a change, cached objects whose type key was removed are purged from every
' DatasourceCache. Each configuration then drops removed types, refreshes changed ones in place,
' adds new ones and persists.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime

Namespace Connectors

  Public Class DatasourceObjectTypeModel

    ''' <summary>
    ''' Sorts one configuration's stored types into three lists by comparing them with the
    ''' discovered ones. Matching is by Key, and only discovered types whose runtime class is
    ''' exactly pRequiredType take part.
    ''' </summary>
    Private Class DatasourceObjectTypeUpdateInformation

      Private _NewTypes As List(Of DatasourceObjectType)
      Private _RemovedTypes As List(Of DatasourceObjectType)
      Private _UpdatedTypes As List(Of DatasourceObjectType)

      Friend ReadOnly Property NewTypes As List(Of DatasourceObjectType)
        Get
          Return _NewTypes
        End Get
      End Property

      Friend ReadOnly Property RemovedTypes As List(Of DatasourceObjectType)
        Get
          Return _RemovedTypes
        End Get
      End Property

      Friend ReadOnly Property UpdatedTypes As List(Of DatasourceObjectType)
        Get
          Return _UpdatedTypes
        End Get
      End Property

      Friend Sub New(pCurrentTypes As IEnumerable(Of DatasourceObjectType),
                     pNewTypes As IEnumerable(Of DatasourceObjectType),
                     pRequiredType As Type)
        _NewTypes = New List(Of DatasourceObjectType)
        _RemovedTypes = New List(Of DatasourceObjectType)
        _UpdatedTypes = New List(Of DatasourceObjectType)
        Dim lNewRelevantTypeCollection = New List(Of DatasourceObjectType)
        Dim lNewKeyCollection = New List(Of String)
        Dim lNewRelevantTypesDict = New Dictionary(Of String, DatasourceObjectType)
        Dim lCurrentKeys = New List(Of String)
        For Each lDatasourceObjectType In pCurrentTypes
          lCurrentKeys.Add(lDatasourceObjectType.Key)
        Next

        For Each lDatasourceObjectType In pNewTypes
          ' Is compares exact runtime types, unlike IsAssignableFrom, so a subclass of
          ' pRequiredType is filtered out.
          If lDatasourceObjectType.GetType Is pRequiredType Then
            lNewRelevantTypeCollection.Add(lDatasourceObjectType)
            lNewKeyCollection.Add(lDatasourceObjectType.Key)
            ' Dictionary.Add throws if two relevant discovered types share a Key.
            lNewRelevantTypesDict.Add(lDatasourceObjectType.Key, lDatasourceObjectType)
          End If
        Next

        '### New
        For Each lDatasourceObjectType In lNewRelevantTypeCollection
          If Not lCurrentKeys.Contains(lDatasourceObjectType.Key) Then
            NewTypes.Add(lDatasourceObjectType)
          End If
        Next

        '### Removed
        For Each lDatasourceObjectType In pCurrentTypes
          ' A stored type whose Key appears only on a discovered type of another class also lands
          ' here, because lNewKeyCollection holds relevant keys only.
          If Not lNewKeyCollection.Contains(lDatasourceObjectType.Key) Then
            RemovedTypes.Add(lDatasourceObjectType)
          End If
        Next

        '### Updated
        For Each lDatasourceObjectType In pCurrentTypes
          ' A stored type that was not removed always has a dictionary entry, since its key is in
          ' lNewKeyCollection. Example: stored A and B with discovered A' and C gives New C,
          ' Removed B, and Updated A only if A.IsEqualTo(A') is false.
          If Not RemovedTypes.Contains(lDatasourceObjectType) Then
            If Not lDatasourceObjectType.IsEqualTo(lNewRelevantTypesDict(lDatasourceObjectType.Key)) Then
              UpdatedTypes.Add(lDatasourceObjectType)
            End If
          End If
        Next
      End Sub

    End Class

    ''' <summary>
    ''' Writes nothing when all three comparisons are empty, so it is harmless to run when nothing
    ''' has changed.
    ''' </summary>
    Friend Shared Sub Initialize()
      Dim lNewTypes = New List(Of DatasourceObjectType)
      Dim lNewTypesDict = New Dictionary(Of String, DatasourceObjectType)
      For Each lType In System.Reflection.Assembly.GetExecutingAssembly.GetTypes
        ' Abstract classes, including the base provider, are skipped. Each concrete provider is
        ' created through a parameterless constructor.
        If Not lType.IsAbstract AndAlso GetType(DatasourceObjectTypeProvider).IsAssignableFrom(lType) Then
          Dim lObjectTypeProvider As DatasourceObjectTypeProvider = DirectCast(Activator.CreateInstance(lType), DatasourceObjectTypeProvider)
          For Each lNewType In lObjectTypeProvider.GetObjectTypes
            lNewTypes.Add(lNewType)
            ' A Key repeated across providers makes Add throw, which aborts Initialize before any
            ' configuration is read.
            lNewTypesDict.Add(lNewType.Key, lNewType)
          Next
          lObjectTypeProvider = Nothing
        End If
      Next

      '##############################
      '#### Update configurations ###
      Dim lQlikSenseConfiguration = QlikSenseConfiguration.Read
      Dim lQlikSenseUpdateInformation = New DatasourceObjectTypeUpdateInformation(lQlikSenseConfiguration.SupportedObjectTypes, lNewTypes, GetType(QlikSenseDatasourceObjectType))

      Dim lQlikViewConfiguration = QlikViewConfiguration.Read
      Dim lQlikViewUpdateInformation = New DatasourceObjectTypeUpdateInformation(lQlikViewConfiguration.SupportedObjectTypes, lNewTypes, GetType(QlikViewDatasourceObjectType))

      Dim lSqlConfiguration = SqlConfiguration.Read
      Dim lSqlUpdateInformation = New DatasourceObjectTypeUpdateInformation(lSqlConfiguration.SupportedObjectTypes, lNewTypes, GetType(SqlDatasourceObjectType))

      Dim lAllUpdateInformations = New List(Of DatasourceObjectTypeUpdateInformation)({lQlikSenseUpdateInformation, lQlikViewUpdateInformation, lSqlUpdateInformation})

      ' The sum of the nine list counts only decides whether anything is written. When it is
      ' nonzero, all three configurations are persisted, even one whose own lists are empty.
      Dim lChangeCount As Integer = 0
      For Each lUpdateInformation In lAllUpdateInformations
        lChangeCount += lUpdateInformation.NewTypes.Count
        lChangeCount += lUpdateInformation.RemovedTypes.Count
        lChangeCount += lUpdateInformation.UpdatedTypes.Count
      Next

      If lChangeCount <> 0 Then
        '####################################
        '#### Update object type ids cache ##
        Dim lAllRemovedIds = New List(Of String)
        ' Removed keys are pooled across configurations, so a key removed from one purges matching
        ' cache objects whichever configuration they belong to.
        For Each lUpdateInformation In lAllUpdateInformations
          For Each lRemovedType In lUpdateInformation.RemovedTypes
            lAllRemovedIds.Add(lRemovedType.Key)
          Next
        Next

        Dim lChangedDatasourceCaches = New List(Of DatasourceCache)

        For Each lDatasourceCache In RuntimeContext.Repository.QueryEntities(Of DatasourceCache)()
          ' ToArray takes a snapshot, so Remove inside the loop does not change the collection
          ' being enumerated.
          Dim lDatasourceCacheObjects = lDatasourceCache.Objects.ToArray
          For Each lObject In lDatasourceCacheObjects
            If lAllRemovedIds.Contains(lObject.Type.Key) Then
              lDatasourceCache.Objects.Remove(lObject)
              ' Each changed cache is recorded once, so it is persisted once.
              If Not lChangedDatasourceCaches.Contains(lDatasourceCache) Then
                lChangedDatasourceCaches.Add(lDatasourceCache)
              End If
            End If
          Next
        Next

        ' Caches are saved before the configurations drop the removed types.
        For Each lDc In lChangedDatasourceCaches
          lDc.Persist()
        Next

        '################################
        '#### Update Qlik Sense config ##
        With lQlikSenseConfiguration
          For Each lRemovedType In lQlikSenseUpdateInformation.RemovedTypes
            ' Removes the same stored instance that the comparison collected.
            .SupportedObjectTypes.Remove(lRemovedType)
          Next
          For Each lUpdatedType In lQlikSenseUpdateInformation.UpdatedTypes
            ' CopyFrom overwrites the stored instance with the discovered values, keeping the
            ' object already held in the configuration instead of replacing it.
            lUpdatedType.CopyFrom(lNewTypesDict.Item(lUpdatedType.Key))
          Next
          For Each lNewType In lQlikSenseUpdateInformation.NewTypes
            ' New types enter the configuration as the discovered instances themselves.
            .SupportedObjectTypes.Add(lNewType)
          Next
          .Persist()
        End With

        '################################
        '#### Update QlikView config ####
        With lQlikViewConfiguration
          For Each lRemovedType In lQlikViewUpdateInformation.RemovedTypes
            ' Same removal, refresh and add sequence as above, applied to the second
            ' configuration.
            .SupportedObjectTypes.Remove(lRemovedType)
          Next
          For Each lUpdatedType In lQlikViewUpdateInformation.UpdatedTypes
            lUpdatedType.CopyFrom(lNewTypesDict.Item(lUpdatedType.Key))
          Next
          For Each lNewType In lQlikViewUpdateInformation.NewTypes
            .SupportedObjectTypes.Add(lNewType)
          Next
          .Persist()
        End With

        '###############################
        '#### Update SQL config ########
        With lSqlConfiguration
          For Each lRemovedType In lSqlUpdateInformation.RemovedTypes
            ' Third configuration, handled with the same sequence.
            .SupportedObjectTypes.Remove(lRemovedType)
          Next
          For Each lUpdatedType In lSqlUpdateInformation.UpdatedTypes
            lUpdatedType.CopyFrom(lNewTypesDict.Item(lUpdatedType.Key))
          Next
          For Each lNewType In lSqlUpdateInformation.NewTypes
            .SupportedObjectTypes.Add(lNewType)
          Next
          ' Each configuration is persisted separately, so a failure here leaves the earlier saves
          ' in place.
          .Persist()
        End With
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Base for classes that declare datasource object types. Initialize instantiates every concrete
  ''' subclass in the executing assembly and merges the results of their GetObjectTypes calls.
  ''' </summary>
  Friend MustInherit Class DatasourceObjectTypeProvider

    ''' <summary>
    ''' Keys returned here must be unique across all providers, or Initialize throws.
    ''' </summary>
    Friend MustOverride Function GetObjectTypes() As IEnumerable(Of DatasourceObjectType)

    Protected Sub New()
    End Sub

  End Class

End Namespace
