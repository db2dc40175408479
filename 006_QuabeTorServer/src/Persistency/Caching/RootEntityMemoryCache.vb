Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying

Namespace Persistency.Caching
  ''' <summary>
  ''' Represents a memory cache of root entities.
  ''' </summary>
  Friend Class RootEntityMemoryCache
    ''' <summary>
    ''' A flag that indicates whether or not the caching service is operating in the context of a transaction.
    ''' </summary>
    <ThreadStatic()> Private Shared m_IsInTransaction As Boolean

    ''' <summary>
    ''' The journal used while the transaction is still ongoing.
    ''' </summary>
    <ThreadStatic()> Private Shared m_TransactionJournal As List(Of JournalEntry) = Nothing

    ''' <summary>
    ''' The cached entities.
    ''' </summary>
    Private _Entities As New EntityList(Of RootEntity)
    Private ReadOnly Property Entities As EntityList(Of RootEntity)
      Get
        Return _Entities
      End Get
    End Property

    ''' <summary>
    ''' The cached entities, organized by ID.
    ''' </summary>
    Private _EntitiesById As New Dictionary(Of Guid, RootEntity)
    Private ReadOnly Property EntitiesById As Dictionary(Of Guid, RootEntity)
      Get
        Return _EntitiesById
      End Get
    End Property

    ''' <summary>
    ''' The cached entities, which should replace the original ones in case of a commit.
    ''' </summary>
    Private _TransactionEntities As New EntityList(Of RootEntity)
    Private ReadOnly Property TransactionEntities As EntityList(Of RootEntity)
      Get
        Return _TransactionEntities
      End Get
    End Property

    ''' <summary>
    ''' The cached entities, which should replace the original ones in case of a commit, organized by ID.
    ''' </summary>
    Private _TransactionEntitiesById As New Dictionary(Of Guid, RootEntity)
    Private ReadOnly Property TransactionEntitiesById As Dictionary(Of Guid, RootEntity)
      Get
        Return _TransactionEntitiesById
      End Get
    End Property

    ''' <summary>
    ''' A flag that indicates whether or not the caching service is operating in the context of a transaction.
    ''' </summary>
    Private Property IsInTransaction As Boolean
      Get
        ' The flag and the journal are thread-static, so each thread has its own transaction
        ' state, while the four entity collections belong to the instance and are shared by every
        ' thread that uses it.
        Return m_IsInTransaction
      End Get
      Set(ByVal pValue As Boolean)
        m_IsInTransaction = pValue
      End Set
    End Property

    ''' <summary>
    ''' The journal of the transaction currently in progress.
    ''' </summary>
    Private Property TransactionJournal As List(Of JournalEntry)
      Get
        Return m_TransactionJournal
      End Get
      Set(ByVal pValue As List(Of JournalEntry))
        m_TransactionJournal = pValue
      End Set
    End Property

    ''' <summary>
    ''' Initializes the caching service with a set of entities.
    ''' </summary>
    Friend Sub Initialize(ByVal pEntities As IEnumerable(Of RootEntity))
      Dim lEntity As RootEntity = Nothing

      ' All four collections are emptied before loading, so Initialize replaces any earlier
      ' content, including an uncommitted working copy.
      Call Me.Entities.Clear()
      Call EntitiesById.Clear()
      Call TransactionEntities.Clear()
      Call TransactionEntitiesById.Clear()

      ' A duplicate Id in pEntities makes Dictionary.Add throw after the list has already taken
      ' the clone.
      For Each lSourceEntity As RootEntity In pEntities
        lEntity = lSourceEntity.GetClone
        Call Entities.Add(lEntity)
        Call EntitiesById.Add(lEntity.Id, lEntity)
      Next

      '   Update the references.
      For Each lCachedEntity As RootEntity In Entities
        For Each lEntityRef As EntityReference In lCachedEntity.GetReferences(EntityReferenceType.Root)
          ' Clones still point at the source objects, so each reference is repointed to the cached
          ' copy with the same Id. Every referenced entity must be in pEntities, or the lookup
          ' throws KeyNotFoundException.
          Call lEntityRef.ReplaceReferencedEntity(EntitiesById(lEntityRef.ReferencedEntity.Id))
        Next
      Next

      ' pEntities is enumerated and cloned a second time, so the working copy shares no objects
      ' with the committed copy. Changes made during a transaction stay invisible to other readers
      ' until commit.
      For Each lSourceEntity As RootEntity In pEntities
        lEntity = lSourceEntity.GetClone
        Call TransactionEntities.Add(lEntity)
        Call TransactionEntitiesById.Add(lEntity.Id, lEntity)
      Next

      '   Update the references.
      For Each lCachedEntity As RootEntity In TransactionEntities
        For Each lEntityRef As EntityReference In lCachedEntity.GetReferences(EntityReferenceType.Root)
          Call lEntityRef.ReplaceReferencedEntity(TransactionEntitiesById(lEntityRef.ReferencedEntity.Id))
        Next
      Next

    End Sub

    ''' <summary>
    ''' Adds an entity to the cache.
    ''' </summary>
    Friend Sub CacheEntity(ByVal pEntity As RootEntity)
      Dim lPreviousEntity As RootEntity = Nothing

      If Not IsInTransaction Then Throw New Exception("Entities cannot be cached in the memory cache without the context of a transaction.")

      '   Get a reference to the previous version of the entity (if any), in order to add it to the journal, which will be used in case of a rollback.
      Call EntitiesById.TryGetValue(pEntity.Id, lPreviousEntity)

      ' Only the working copy changes here; the committed copy is updated by replaying the journal
      ' at commit.
      Call CacheEntity(pEntity, TransactionEntities, TransactionEntitiesById)

      ' The journal keeps clones, so later changes to pEntity or to the cached object do not alter
      ' the entry. PreviousEntity comes from the committed copy, not the working copy. Nothing
      ' means the entity is new and is removed again on rollback.
      Call TransactionJournal.Add(New CacheJournalEntry(pEntity.GetClone, lPreviousEntity?.GetClone))

    End Sub
    Private Sub CacheEntity(ByVal pEntity As RootEntity, ByVal pTargetList As EntityList(Of RootEntity), ByVal pTargetDictionary As Dictionary(Of Guid, RootEntity))
      Dim lEntity As RootEntity = Nothing

      ' An existing cached object is overwritten in place, so other cached entities that reference
      ' it stay valid.
      If pTargetDictionary.TryGetValue(pEntity.Id, lEntity) Then
        Call lEntity.CloneFrom(pEntity)
      Else
        lEntity = pEntity.GetClone
        Call pTargetList.Add(lEntity)
        Call pTargetDictionary.Add(lEntity.Id, lEntity)
      End If

      ' References are repointed into the target set, so any entity referenced here must already
      ' be cached there, or the lookup throws KeyNotFoundException.
      For Each lEntityRef As EntityReference In lEntity.GetReferences(EntityReferenceType.Root)
        Call lEntityRef.ReplaceReferencedEntity(pTargetDictionary(lEntityRef.ReferencedEntity.Id))
      Next
    End Sub

    ''' <summary>
    ''' Removes an entity from the cache.
    ''' </summary>
    Friend Sub UncacheEntity(ByVal pEntity As RootEntity)
      Dim lEntity As RootEntity = Nothing

      If Not IsInTransaction Then Throw New Exception("Entities cannot be uncached from the memory cache without the context of a transaction.")

      Call EntitiesById.TryGetValue(pEntity.Id, lEntity)
      If lEntity Is Nothing Then Call TransactionEntitiesById.TryGetValue(pEntity.Id, lEntity)

      Call UncacheEntity(pEntity, TransactionEntities, TransactionEntitiesById)

      ' The removal is journalled when either the committed copy or the working copy holds the
      ' entity; the working copy is changed either way.
      If lEntity IsNot Nothing Then Call TransactionJournal.Add(New UncacheJournalEntry(lEntity.GetClone))
    End Sub
    Private Sub UncacheEntity(ByVal pEntity As RootEntity, ByVal pTargetList As EntityList(Of RootEntity), ByVal pTargetDictionary As Dictionary(Of Guid, RootEntity))
      ' Removal is by Id; references that other cached entities hold to the removed object are
      ' left as they are.
      Call pTargetList.Remove(pEntity.Id)
      Call pTargetDictionary.Remove(pEntity.Id)
    End Sub

    ''' <summary>
    ''' Retrieves an entity from the cache.
    ''' </summary>
    Friend Function ReadEntity(ByVal pType As Type, ByVal pId As Guid) As RootEntity
      Return ReadEntities(pType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault
    End Function

    ''' <summary>
    ''' Retrieves entities from the cache based on a specified set of conditions.
    ''' </summary>
    Friend Function ReadEntities(ByVal pTypeName As String, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
      Return ReadEntities(EntityModel.GetEntityDefinition(pTypeName).EntityType, pQueryComponents)
    End Function
    Friend Function ReadEntities(ByVal pType As Type, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
      Dim lEntity As RootEntity = Nothing
      Dim lResult As New EntityList(Of RootEntity)
      Dim lTargetEntities As EntityList(Of RootEntity) = Nothing
      Dim lTargetEntitiesById As Dictionary(Of Guid, RootEntity) = Nothing
      Dim lSourceVsTargetMappings As New Dictionary(Of Guid, RootEntity)

      ' The source is chosen from the calling thread's flag only.
      If IsInTransaction Then
        '   If we are operating within the scope of a transaction, then obviously we will read entities from the transaction entities list.
        lTargetEntities = TransactionEntities
        lTargetEntitiesById = TransactionEntitiesById

      Else
        '   If we are not operating within the scope of a transaction, then we will read entities from the actual entities list.
        lTargetEntities = Entities
        lTargetEntitiesById = EntitiesById

      End If

      ' The dictionary shortcut applies only to a single Id Equals condition; any other query
      ' scans the list.
      If pQueryComponents.Count = 1 AndAlso TypeOf pQueryComponents.First Is EntityPropertyQueryCondition AndAlso
         pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).PropertyName = "Id" AndAlso
         pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).QueryOperator = EntityPropertyQueryOperator.Equals Then
        '   Simple optimization for when an entity is requested by ID.
        If lTargetEntitiesById.TryGetValue(pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).Value, lEntity) Then
          ' One mapping dictionary is shared by every deep clone in the call. An unknown Id gives
          ' an empty list, so ReadEntity returns Nothing.
          Call lResult.Add(lEntity.GetDeepClone(lSourceVsTargetMappings))
        End If

        Return lResult

      Else
        For Each lEntity In lTargetEntities.QueryEntities(pType, pQueryComponents)
          Call lResult.Add(lEntity.GetDeepClone(lSourceVsTargetMappings))
        Next

        Return lResult

      End If

    End Function

    ''' <summary>
    ''' Begins a transaction.
    ''' </summary>
    Friend Sub BeginTransaction()

      IsInTransaction = True
      ' A second call replaces the journal, and its earlier entries are neither committed nor
      ' rolled back.
      TransactionJournal = New List(Of JournalEntry)

    End Sub

    ''' <summary>
    ''' Commits the ongoing transaction.
    ''' </summary>
    Friend Sub CommitTransaction()

      ' Entries are replayed in the order they were recorded, so an entity is committed after the
      ' entities it references. GetType matching is exact, so a subclass of an entry type would be
      ' skipped.
      For Each lJournalEntry As JournalEntry In TransactionJournal
        Select Case lJournalEntry.GetType
          Case GetType(CacheJournalEntry)
            Call CacheEntity(CType(lJournalEntry, CacheJournalEntry).Entity, Entities, EntitiesById)

          Case GetType(UncacheJournalEntry)
            Call UncacheEntity(CType(lJournalEntry, UncacheJournalEntry).Entity, Entities, EntitiesById)

        End Select
      Next

      IsInTransaction = False
      ' The journal is left as Nothing, so a commit or rollback without BeginTransaction throws
      ' NullReferenceException.
      Call TransactionJournal.Clear()
      TransactionJournal = Nothing

    End Sub

    ''' <summary>
    ''' Rolls back the ongoing transaction.
    ''' </summary>
    Friend Sub RollbackTransaction()

      '   Reverse the journal.
      TransactionJournal.Reverse()

      ' The journal was reversed in place just above, so the latest change is undone first. An
      ' entity cached twice ends at its committed version because both entries hold that version.
      For Each lJournalEntry As JournalEntry In TransactionJournal
        Select Case lJournalEntry.GetType
          Case GetType(CacheJournalEntry)
            With CType(lJournalEntry, CacheJournalEntry)
              If .PreviousEntity Is Nothing Then
                ' Only the working copy is restored; the committed copy was never touched during
                ' the transaction.
                Call UncacheEntity(.Entity, TransactionEntities, TransactionEntitiesById)

              Else
                Call CacheEntity(.PreviousEntity, TransactionEntities, TransactionEntitiesById)

              End If
            End With


          Case GetType(UncacheJournalEntry)
            Call CacheEntity(CType(lJournalEntry, UncacheJournalEntry).Entity, TransactionEntities, TransactionEntitiesById)

        End Select
      Next

      IsInTransaction = False
      Call TransactionJournal.Clear()
      TransactionJournal = Nothing

    End Sub

    ''' <summary>
    ''' Represents a journal entry used to keep track of operation done during a transaction, in order to allow a rollback in case the transaction fails.
    ''' </summary>
    Private MustInherit Class JournalEntry

    End Class

    ''' <summary>
    ''' Represents a journal entry for a caching operation.
    ''' </summary>
    Private Class CacheJournalEntry
      Inherits JournalEntry

      ''' <summary>
      ''' Creates a new CacheJournalEntry instance.
      ''' </summary>
      Friend Sub New(ByVal pEntity As RootEntity, ByVal pPreviousEntity As RootEntity)

        Me.Entity = pEntity
        Me.PreviousEntity = pPreviousEntity

      End Sub

      ''' <summary>
      ''' The entity that has been cached.
      ''' </summary>
      Friend ReadOnly Property Entity As RootEntity = Nothing

      ''' <summary>
      ''' If applicable, the previous version of the entity that was overwritten by the cache operation.
      ''' </summary>
      Friend ReadOnly Property PreviousEntity As RootEntity = Nothing

    End Class

    ''' <summary>
    ''' Represents a journal entry for an uncaching operation.
    ''' </summary>
    Private Class UncacheJournalEntry
      Inherits JournalEntry

      ''' <summary>
      ''' Creates a new UncacheJournalEntry instance.
      ''' </summary>
      Friend Sub New(ByVal pEntity As RootEntity)

        Me.Entity = pEntity

      End Sub

      ''' <summary>
      ''' The entity that has been removed from the cache.
      ''' </summary>
      Friend ReadOnly Property Entity As RootEntity = Nothing

    End Class
  End Class
End Namespace
