Imports System.Data.Sqlite
Imports System.IO
Imports System.Text
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Deployment
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Caching
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Patching
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Extensions

Namespace Persistency

''' <summary>
''' Root entities are stored as serialized content. The Entity table holds Id and type, the Content
''' table the bytes, the Reference table one row per root reference, and the Index table the values
''' of indexed properties and child lists. Memory-cached types are served from MemoryCache once
''' construction has finished; other types are read from the database through a per-thread read
''' cache.
''' </summary>
Friend NotInheritable Class Repository
    Inherits RepositoryBase
    
    ''' <summary>Contains the memory cache for entities.</summary>
    Private ReadOnly Property MemoryCache As RootEntityMemoryCache = New RootEntityMemoryCache
    ''' <summary>Holds flat list of all memory-cached types.</summary>
    Private ReadOnly Property MemoryCachedTypes As Type() = Nothing
    ''' <summary>Holds flat list of all memory-cached type names.</summary>
    Private ReadOnly Property MemoryCachedTypeNames As String() = Nothing
    ''' <summary>Flag that indicates whether the memory cache has been initialized.</summary>
    Private ReadOnly Property IsMemoryCacheInitialized As Boolean = False
    
    ''' <summary>Holds the read cache of the current thread.</summary>
    <ThreadStatic()> Private Shared m_ReadCache As SimpleRootEntityCache = Nothing
    
    ''' <summary>Represents a local cache that is used temporarily during read operations.</summary>
    Private Class SimpleRootEntityCache
        
        ''' <summary>
        ''' Keyed by Id alone, so caching a second instance with the same Id replaces the first.
        ''' </summary>
        Private ReadOnly Property EntitiesById As Dictionary(Of Guid, RootEntity) = New Dictionary(Of Guid, RootEntity)
        
        Friend Sub Clear()
            EntitiesById.Clear()
        End Sub
        
        Friend Function Contains(ByVal pId As Guid) As Boolean
            Return EntitiesById.ContainsKey(pId)
        End Function
        
        Friend Function Read(ByVal pId As Guid) As RootEntity
            Dim lEntity = CType(Nothing, RootEntity)
            If EntitiesById.TryGetValue(pId, lEntity) = False Then Return Nothing
            Return lEntity
        End Function
        
        Friend Sub Cache(ByVal pEntity As RootEntity)
            EntitiesById(pEntity.Id) = pEntity
        End Sub
        
        Friend Sub Uncache(ByVal pEntity As RootEntity)
            EntitiesById.Remove(pEntity.Id)
        End Sub
        
    End Class
    
    ''' <summary>Represents the read cache for root entities.</summary>
    Private ReadOnly Property ReadCache As SimpleRootEntityCache
        Get
            ' A ThreadStatic field initializer runs on only one thread, so each thread creates its
            ' own cache here on first use. The field is Shared, so all Repository instances on the
            ' same thread share one read cache.
            If m_ReadCache Is Nothing Then m_ReadCache = New SimpleRootEntityCache
            Return m_ReadCache
        End Get
    End Property
    
    ''' <summary>Opens a connection to the repository file that is located at a specific file path and indicates which entity types shall be cached.</summary>
    ''' <param name="pFilePath">The file path of the repository file to be opened.</param>
    ''' <param name="pCachedEntityTypes">One or more types of entities that shall be held in a memory cache for optimized access.</param>
    Friend Sub New(ByVal pFilePath As String, ParamArray ByVal pCachedEntityTypes As Type())
        MyBase.New(pFilePath)
        'Create a list that contains all assignable entity types from all cached entity types
        Dim lMemoryCachedTypes As New List(Of Type)
        For Each lType In pCachedEntityTypes
            For Each lAssignableType In EntityModel.GetEntityDefinition(lType).AssignableEntityTypes
                ' The Contains check keeps each type once when several cached types share
                ' assignable types.
                If lMemoryCachedTypes.Contains(lAssignableType) = False Then lMemoryCachedTypes.Add(lAssignableType)
            Next
        Next
        'Create an array of assignable entity types that contains only memory-cached entity types
        Me.MemoryCachedTypes = lMemoryCachedTypes.ToArray
        lMemoryCachedTypes = Nothing
        'Validate memory-cached entity types
        For Each lEntityType In pCachedEntityTypes
            ' Runs after MemoryCachedTypes is filled, since the check looks up referenced types in
            ' that array. It throws if a cached type references, directly or through a child
            ' entity list, a root entity type that is not cached.
            ValidateMemoryCachedType(lEntityType, New List(Of Type))
        Next
        'Initialize memory cache by reading all entities that are of the specified memory-cached entity types
        Using CreateReadContext()
            Dim lEntities As New List(Of RootEntity)
            For Each lEntityType In pCachedEntityTypes
                lEntities.AddRange(ReadEntitiesFromReadCacheOrDatabase(lEntityType))
            Next
            MemoryCache.Initialize(lEntities.ToList)
            lEntities = Nothing
        End Using
        ' Set only once the memory cache holds its entities. While it is False, every read goes to
        ' the database, including the reference lookups made while deserializing the entities
        ' above, and the still empty memory cache is never queried.
        Me.IsMemoryCacheInitialized = True
    End Sub
    
    ''' <summary>
    ''' Counts database rows directly, bypassing the memory cache.
    ''' </summary>
    Friend Function CountEntities(Of T As RootEntity)(ByVal ParamArray pQueryConditions As EntityQueryCondition()) As Integer
        Using CreateReadContext()
            Return ReadEntityCountFromDatabase(GetType(T), pQueryConditions)
        End Using
    End Function
    
    ''' <summary>Composes a query for one root entity of a particular type and evaluates it.</summary>
    ''' <typeparam name="T">The type of the root entity to be returned.</typeparam>
    ''' <param name="pId">The ID of the root entity to be returned.</param>
    Friend Function QueryEntity(Of T As RootEntity)(ByVal pId As Guid) As T
        Return CType(QueryEntity(GetType(T), pId), T)
    End Function
    ''' <summary>Composes a query for one root entity of a particular type and evaluates it.</summary>
    ''' <param name="pEntityType">The type of the root entity to be returned.</param>
    ''' <param name="pId">The ID of the root entity to be returned.</param>
    Friend Function QueryEntity(ByVal pEntityType As Type, ByVal pId As Guid) As RootEntity
        ' A single Id equality, so the read cache can answer it.
        Return QueryEntities(pEntityType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault
    End Function
    
    ''' <summary>Composes a query for root entities of a particular type and evaluates it.</summary>
    ''' <typeparam name="T">The type of the root entities to be returned.</typeparam>
    ''' <param name="pQueryComponents">One or more query components that shall describe the query.</param>
    Friend Function QueryEntities(Of T As RootEntity)(ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of T)
        Dim lQueryEntities As New EntityList(Of T)
        For Each lEntity In QueryEntities(GetType(T), pQueryComponents)
            lQueryEntities.Add(CType(lEntity, T))
        Next
        Return lQueryEntities
    End Function
    ''' <summary>Composes a query for root entities of a particular type and evaluates it.</summary>
    ''' <param name="pEntityType">The type of the root entities to be returned.</param>
    ''' <param name="pQueryComponents">One or more query components that shall describe the query.</param>
    Friend Function QueryEntities(ByVal pEntityType As Type, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
        Using CreateReadContext()
            Return ReadEntitiesFromCacheOrDatabase(pEntityType, pQueryComponents)
        End Using
    End Function
    
    ''' <summary>Persists an entity in the repository on the same way as <see cref="Batch"/> would do.</summary>
    ''' <param name="pEntity">The entity to be persisted.</param>
    Friend Function PersistEntity(ByVal pEntity As RootEntity) As RepositoryOperationResult
        ' A batch of one operation, with its own transaction and change notification; the metric
        ' records the outcome.
        Dim lResult = Batch(New PersistRepositoryOperation(pEntity))
        Monitoring.Instance.IncrementEntityOperation("persist", If(lResult.Success = True, "success", "failure"))
        Return lResult
    End Function
    
    ''' <summary>Deletes an entity in the repository on the same way as <see cref="Batch"/> would do.</summary>
    ''' <param name="pEntity">The entity to be deleted.</param>
    Friend Function DeleteEntity(ByVal pEntity As RootEntity) As RepositoryOperationResult
        Dim lResult = Batch(New DeleteRepositoryOperation(pEntity))
        Monitoring.Instance.IncrementEntityOperation("delete", If(lResult.Success = True, "success", "failure"))
        Return lResult
    End Function
    
    ''' <summary>Patches specific properties of a particular entity in the repository.</summary>
    ''' <param name="pEntity">The entity to be patched.</param>
    ''' <param name="pPatchInstructions">One or more <see cref="EntityPropertyPatchInstruction"/> objects that describe which properties shall be patched.</param>
    Friend Function PatchEntity(ByVal pEntity As RootEntity, ParamArray pPatchInstructions As EntityPropertyPatchInstruction()) As RepositoryOperationResult
        Dim lResult = Batch(New PatchRepositoryOperation(pEntity, pPatchInstructions))
        Monitoring.Instance.IncrementEntityOperation("patch", If(lResult.Success = True, "success", "failure"))
        Return lResult
    End Function
    
    ''' <summary>Executes a batch of repository operations within a repository transaction as write operations.</summary>
    ''' <param name="pOperations">The repository operations to be executed.</param>
    Friend Function Batch(ByVal ParamArray pOperations As RepositoryOperation()) As RepositoryOperationResult
        Dim lResult As RepositoryOperationResult = Nothing
        Dim lModifiedTypes As New List(Of Type)
        Using CreateWriteContext()
            ' One transaction covers all operations, so a failure in any of them undoes the rows
            ' written by earlier ones. Exceptions thrown by an operation come back from
            ' BatchInternally as a failed result, so the commit or rollback below is always
            ' reached.
            BeginTransaction()
            lResult = BatchInternally(pOperations)
            Using CreateCommitContext()
                ' Commit and rollback also reach the memory cache through OnCommitTransaction and
                ' OnRollbackTransaction, so cached entities follow the database.
                If lResult.Success = True Then
                    CommitTransaction()
                Else
                    RollbackTransaction()
                End If
            End Using
            ' Listeners are notified only after a commit, once per distinct type. Only the types
            ' of the entities named in the operations are reported; entities deleted or patched in
            ' cascade are not added. A rolled-back batch notifies nobody.
            If lResult.Success = True Then
                'Collect types of entities that were modified during the batch operation
                For Each lOperation In pOperations
                    If lModifiedTypes.Contains(lOperation.Entity.GetType) = False Then lModifiedTypes.Add(lOperation.Entity.GetType)
                Next
                'Notify the runtime context that the specified entity types have been modified
                RuntimeContext.NotifyRepositoryOperationsCompleted(lModifiedTypes)
            End If
        End Using
        Return lResult
    End Function
    
    ''' <summary>Collects all entities that are referencing a specific root entity, regardless if the references have been defined directly or through child entity lists.</summary>
    ''' <param name="pEntity">The referenced root entity.</param>
    Friend Function GetReferencingRootEntities(ByVal pEntity As RootEntity) As EntityList(Of Entity)
        Dim lReferencingRootEntities As New EntityList(Of Entity)
        Dim lReferencingRootEntityId As Guid = Guid.Empty
        Using CreateReadContext()
            ReadCache.Clear()
            ' Same filter as the deletion check, so the result lists the root entities that would
            ' block the deletion of pEntity.
            Using lCommand = GetCommand("SELECT DISTINCT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityId]=@Id AND [CascadedDeletion]=@False AND [CascadedRemoval]=@False")
                With lCommand
                    .Parameters.AddWithValue("Id", pEntity.Id.ToString())
                    .Parameters.AddWithValue("False", False)
                    Using lReader = .ExecuteReader()
                        With lReader
                            Do While .Read
                                lReferencingRootEntityId = New Guid(.Item("ReferencingRootEntityId").ToString())
                                ' An entity that references pEntity from several places has
                                ' several rows; DISTINCT on Id and type together with this check
                                ' keeps it once.
                                If lReferencingRootEntities.Contains(lReferencingRootEntityId) = True Then Continue Do
                                lReferencingRootEntities.Add(ReadEntityFromCacheOrDatabase(EntityModel.GetEntityDefinition(.Item("ReferencingRootEntityType").ToString).EntityType, lReferencingRootEntityId))
                            Loop
                        End With
                    End Using
                End With
            End Using
            Monitoring.Instance.IncrementDbSelectOperation("Reference")
        End Using
        Return lReferencingRootEntities
    End Function
    
    Friend Function DeployEntities(ByVal pName As String, ByVal pDescription As String, ByVal pSource As String, ByVal pSilentMode As Boolean, ByVal ParamArray pEntities As WorkspaceEntity()) As DeploymentResult
        Dim lDeploymentContext As DeploymentContext = Nothing
        Dim lNewPastDeployment As PastDeployment = Nothing
        Dim lOperations As New List(Of RepositoryOperation)
        'The deployment will be processed within a repository write context, but the deployment may persist a bunch of
        'objects. If persisting of one of these objects fails, the whole deployment fails, and all objects that were
        'previously persisted within the deployment process will be rolled back by the repository again.
        Using CreateWriteContext()
            'Determine entities to persist remotely and permanently in the database
            lDeploymentContext = New DeploymentContext(pName, pDescription, Me, pEntities)
            'If the deployment context contains errors, cancel the deployment
            If lDeploymentContext.HasErrors = True Then Return lDeploymentContext.CreateResult
            'Batch entity persistence and collect modified types within the repository
            For Each lEntityToPersist In lDeploymentContext.GetEntitiesToPersist
                ' EntitiesToPersist already has referenced entities before the entities that
                ' reference them.
                lOperations.Add(New PersistRepositoryOperation(lEntityToPersist))
            Next
            'Persist a deployment history entry
            lNewPastDeployment = New PastDeployment
            ' The history entry is built even in silent mode but is persisted only when
            ' pSilentMode is False. Its notifications are taken before the batch runs.
            lNewPastDeployment.Workspace = lDeploymentContext.LocalWorkspace
            lNewPastDeployment.Type = PastDeployment.PastDeploymentType.Incoming
            lNewPastDeployment.Name = pName
            lNewPastDeployment.Description = pDescription
            lNewPastDeployment.Source = pSource
            lNewPastDeployment.DeploymentDateTimeUtc = DateTime.UtcNow
            lNewPastDeployment.Notifications = lDeploymentContext.CreateResult.Notifications
            'The deployment history entry will be persisted only if the user does not want to perform a silent deployment
            If pSilentMode = False Then lOperations.Add(New PersistRepositoryOperation(lNewPastDeployment))
            ' The whole deployment is a single batch with its own transaction, so when one entity
            ' fails, none of them is persisted.
            Dim lResult2 = Me.Batch(lOperations.ToArray)
            'Throw an error if the persist operation fails, thereby cancelling the deployment
            If lResult2.Success = False Then
                ' A failed batch becomes an exception. Errors found by the deployment context,
                ' before any write, return a result and persist nothing.
                Select Case lResult2.Type
                    Case RepositoryOperationResult.RepositoryOperationResultType.Exception
                        Throw New Exception("The deployment has failed.", lResult2.Exception)
                    Case RepositoryOperationResult.RepositoryOperationResultType.EntityValidationFailed
                        Throw New Exception("The deployment has failed because of the following validation problem: " & _
                                            Environment.NewLine & _
                                            lResult2.ValidationResult.GetNotification.GetLocalizedNotification.ToHtmlCode)
                    Case RepositoryOperationResult.RepositoryOperationResultType.RequiredReferencedEntityDoesNotExist
                        Throw New Exception("The deployment has failed because required referenced entity '" & lResult2.MissingReferencedEntity.GetType.Name & "' with ID '" & lResult2.MissingReferencedEntity.Id.ToString() & "' does not exist in the target repository.")
                    Case Else
                        Throw New Exception("The deployment has failed.")
                End Select
            End If
            'Return result
            Return lDeploymentContext.CreateResult
        End Using
    End Function
    
    Friend Function GetDirectQueryResult(ByVal pSqlQuery As String, ByVal ParamArray pParameterValues As Object()) As DirectQueryResultTable
        Dim lTable As New Repository.DirectQueryResultTable
        Using CreateReadContext()
            Using lCommand = GetDirectQueryCommand(pSqlQuery, pParameterValues)
                Using lReader = lCommand.ExecuteReader
                    'Read result rows
                    Do While lReader.Read
                        lTable.Rows.Add(New Repository.DirectQueryResultTableRow)
                        With lTable.Rows.Last
                            For columnIndex = 0 To lReader.FieldCount - 1
                                ' Values are keyed by column name, so a result with two columns of
                                ' the same name throws at the second.
                                .ValuesByColumnName.Add(lReader.GetName(columnIndex), lReader.GetValue(columnIndex))
                            Next
                        End With
                    Loop
                End Using
            End Using
        End Using
        Return lTable
    End Function
    
    Friend Function GetDirectQueryScalarResult(Of T)(ByVal pSqlQuery As String, ByVal ParamArray pParameterValues As Object()) As T
        Using CreateReadContext()
            Using lCommand = GetDirectQueryCommand(pSqlQuery, pParameterValues)
                ' ExecuteScalar returns Nothing when there is no row, and Convert.ChangeType
                ' cannot turn that into a value type.
                Return CType(Convert.ChangeType(lCommand.ExecuteScalar, GetType(T)), T)
            End Using
        End Using
    End Function
    
    Friend Function GetDirectQueryEntities(Of T As RootEntity)(ByVal pSqlQuery As String, ByVal ParamArray pParameterValues As Object()) As EntityList(Of T)
        Dim lEntity As Entity = Nothing
        Dim lEntities As New EntityList(Of T)
        Dim lContent As Byte() = Nothing
        Using CreateReadContext()
            Using lCommand = GetDirectQueryCommand(pSqlQuery, pParameterValues)
                Using lReader = lCommand.ExecuteReader
                    'Read result rows
                    Do While lReader.Read
                        ' The query must return a Content column holding a serialized root entity.
                        ' Rows whose entity is not a T are skipped, but their bytes are still
                        ' counted.
                        lContent = CType(lReader.Item("Content"), Byte())
                        lEntity = Me.ReadEntity(lContent)
                        Monitoring.Instance.IncrementDbBytesRead(lContent.Length)
                        If (TypeOf lEntity Is T) = False Then Continue Do
                        lEntities.Add(CType(lEntity, T))
                    Loop
                End Using
            End Using
        End Using
        Return lEntities
    End Function
    
    ''' <summary>Executes an entity query and counts the matching entities in the database.</summary>
    ''' <param name="pEntityType">The requested entity type.</param>
    ''' <param name="pQueryConditions">Query conditions that the counted entities shall fulfill.</param>
    Private Function ReadEntityCountFromDatabase(ByVal pEntityType As Type, ByVal ParamArray pQueryConditions As EntityQueryCondition()) As Integer
        Using lCommand = BuildEntityQuery(RootEntityQueryType.Count, pEntityType, pQueryConditions)
            Monitoring.Instance.IncrementDbSelectOperation("-")
            Return Convert.ToInt32(lCommand.ExecuteScalar)
        End Using
    End Function
    
    Private Function ReadEntityFromCacheOrDatabase(ByVal pType As Type, ByVal pId As Guid) As RootEntity
        Return ReadEntitiesFromCacheOrDatabase(pType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault
    End Function
    
    Private Function ReadEntitiesFromCacheOrDatabase(ByVal pType As Type, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
        Return ReadEntitiesFromCacheOrDatabase(pType.Name, pQueryComponents)
    End Function
    
    Private Function ReadEntitiesFromCacheOrDatabase(ByVal pTypeName As String, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
        Dim lEntities As New EntityList(Of RootEntity)
        Dim lNeedsQuery As Boolean = False
        Dim lNeedsRead As Boolean = False
        ' The requested type is split by its assignable types. Memory-cached ones are answered
        ' from MemoryCache and the rest from the database. Until construction has finished,
        ' everything comes from the database.
        For Each lType In EntityModel.GetEntityDefinition(pTypeName).AssignableEntityTypes
            If Me.IsMemoryCacheInitialized = True AndAlso Me.IsMemoryCachedType(lType) = True Then
                lNeedsQuery = True
            Else
                lNeedsRead = True
            End If
        Next
        'Read entities from memory cache
        If lNeedsQuery = True Then
            For Each lEntity In MemoryCache.ReadEntities(pTypeName, pQueryComponents)
                lEntities.Add(lEntity)
            Next
        End If
        'Read other entities from read cache or database
        If lNeedsRead = True Then
            For Each lEntity In ReadEntitiesFromReadCacheOrDatabase(EntityModel.GetEntityDefinition(pTypeName).EntityType, pQueryComponents)
                ' The database query covers all assignable types, so rows of memory-cached types
                ' are dropped here to avoid returning them twice.
                If (Me.IsMemoryCacheInitialized = True AndAlso Me.IsMemoryCachedType(lEntity.GetType) = True) Then Continue For
                lEntities.Add(lEntity)
            Next
        End If
        Return lEntities
    End Function
    
    Private Function ReadEntitiesFromReadCacheOrDatabase(ByVal pType As Type, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As EntityList(Of RootEntity)
        Dim lEntity As RootEntity = Nothing
        Dim lEntities As New EntityList(Of RootEntity)
        Dim lContent As Byte() = Nothing
        'If a root entity is queried by ID, look up its presence in the local read cache
        If pQueryComponents.Count = 1 AndAlso TypeOf pQueryComponents.First Is EntityPropertyQueryCondition AndAlso _
        pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).PropertyName = "Id" AndAlso _
        pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).QueryOperator = EntityPropertyQueryOperator.Equals Then
            ' The shortcut applies only when the whole query is a single Id equality; any other
            ' component, such as a limit, sends the query to the database.
            lEntity = ReadCache.Read(CType(pQueryComponents.First.CastAs(Of EntityPropertyQueryCondition).Value, Guid))
            If lEntity IsNot Nothing Then
                lEntities.Add(lEntity)
                Return lEntities
            End If
        End If
        ' Each row is read into a new instance, even when the read cache already holds one with
        ' that Id, and that new instance replaces the cached one.
        Using lCommand = BuildEntityQuery(RootEntityQueryType.Read, pType, pQueryComponents)
            Using lReader = lCommand.ExecuteReader
                Do While lReader.Read
                    'Read entity
                    lEntity = CType(EntityModel.CreateEntity(lReader.Item("Type").ToString), RootEntity)
                    lEntity.Id = New Guid(lReader.Item("Id").ToString())
                    'Cache entity locally in case the requesting database interaction wants to ensure that each root entity occurs only once in an object graph
                    ReadCache.Cache(lEntity)
                    'Copy the root entity's content into the root entity
                    lContent = CType(lReader.Item("Content"), Byte())
                    ' The entity is placed in the read cache before its content is read. A
                    ' reference back to it, met while reading that content, then resolves through
                    ' the Id lookup above to this same instance, instead of reading the row again
                    ' and recursing without end.
                    ReadEntity(lContent, lEntity)
                    Monitoring.Instance.IncrementDbBytesRead(lContent.Length)
                    'Add entity to result list
                    lEntities.Add(lEntity)
                Loop
            End Using
        End Using
        Monitoring.Instance.IncrementDbSelectOperation("-")
        Return lEntities
    End Function
    
    ''' <summary>Persists a root entity within the current transaction.</summary>
    ''' <param name="pEntity">The root entity to be persisted.</param>
    ''' <param name="pType">The way the root entity shall be persisted.</param>
    Private Function PersistInternally(ByVal pEntity As RootEntity, ByVal pType As RootEntityPersistenceType) As RepositoryOperationResult
        Dim lExistingEntity As RootEntity = Nothing
        Dim lEntitiesAndComponents As New EntityList(Of Entity)
        Dim lInformation As RootEntityPersistenceInformation = Nothing
        Dim lValidationResult As EntityValidationResult = Nothing
        Dim lContent As Byte() = Nothing
        ' Build runs the entity's OnBeforePersist first, so the references and the content written
        ' below include whatever that hook changes.
        lInformation = RootEntityPersistenceInformation.Build(pEntity, pType)
        ' Cleared so that the stored state is read again from the database rather than taken from
        ' instances left by earlier reads on this thread.
        ReadCache.Clear()
        'Validate the entity
        lValidationResult = pEntity.Validate
        If lValidationResult.Success = False Then Return RepositoryOperationResult.FromFailedEntityValidationResult(lValidationResult)
        'Read the currently persisted state of the entity
        lExistingEntity = ReadEntityFromCacheOrDatabase(lInformation.Entity.GetType, lInformation.Entity.Id)
        'Collect the entity and its components
        lEntitiesAndComponents.Add(lInformation.Entity)
        For Each lReference In lInformation.References
            If lReference.ReferenceType = EntityReferenceType.Component Then lEntitiesAndComponents.Add(lReference.ReferencedEntity)
        Next
        'Skip persisting if the entity has not changed
        If lInformation.Entity.IsEqualTo(lExistingEntity) = True AndAlso RuntimeContext.PersistIfEqual = False Then
            lInformation.Entity.Version = lExistingEntity.Version
            Return RepositoryOperationResult.FromSuccess
        End If
        'Cancel if the entity has been changed in the meantime
        If lExistingEntity IsNot Nothing AndAlso lInformation.Entity.Version <> lExistingEntity.Version Then Return RepositoryOperationResult.FromEntityHasChanged
        ' A type change is rejected because the update below rewrites only the content, while the
        ' type stays as stored in the Entity table.
        If lExistingEntity IsNot Nothing AndAlso lInformation.Entity.GetType IsNot lExistingEntity.GetType Then Throw New Exception("The type of an entity cannot change.")
        ' The workspace check applies only when the stored entity has a workspace; an entity
        ' stored without one may receive a workspace.
        If lExistingEntity IsNot Nothing AndAlso TypeOf lInformation.Entity Is WorkspaceEntity AndAlso lExistingEntity.CastAs(Of WorkspaceEntity).Workspace IsNot Nothing AndAlso _
        lInformation.Entity.CastAs(Of WorkspaceEntity).Workspace.Id <> lExistingEntity.CastAs(Of WorkspaceEntity).Workspace.Id Then Throw New Exception("The workspace of an entity cannot change.")
        'Assure that all required referenced root entities exist
        For Each lRequiredReference In lInformation.RequiredReferences
            ' Each required reference must exist exactly once among its type's assignable types. A
            ' reference to an unsaved root entity therefore fails, so referenced entities have to
            ' be persisted first, earlier in the same batch if need be.
            If ReadEntityCountFromDatabase(lRequiredReference.GetType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, lRequiredReference.Id)) <> 1 Then Return RepositoryOperationResult.FromRequiredReferencedEntityDoesNotExist(lRequiredReference)
        Next
        ' Only normal saves restore insert-only values from the stored state. Patch saves keep the
        ' new values, and that is the only way PatchInternally can change such properties.
        If lExistingEntity IsNot Nothing AndAlso lInformation.Type = RootEntityPersistenceType.Normal Then
            'Keep the values of properties that are set only on insertion
            For Each lExistingEntityOrComponent In lExistingEntity.GetComponentsAndSelf
                For Each lProperty In lExistingEntityOrComponent.GetProperties
                    ' Old insert-only values are applied only to the entity and to the components
                    ' still present in the new state; removed components are skipped.
                    If lProperty.HasFeature(EntityPropertyFeature.InsertedOnly) = True AndAlso lEntitiesAndComponents.Contains(lExistingEntityOrComponent.Id) = True Then
                        lEntitiesAndComponents.QueryEntity(lExistingEntityOrComponent.Id).SetPropertyValue(lProperty.Name, lProperty.Value)
                    End If
                Next
            Next
            'Notify the entity and its components that they are being updated
            For Each lExistingEntityOrComponent In lExistingEntity.GetComponentsAndSelf
                If lEntitiesAndComponents.Contains(lExistingEntityOrComponent.Id) = True Then lEntitiesAndComponents.QueryEntity(lExistingEntityOrComponent.Id).OnUpdating(lExistingEntityOrComponent)
            Next
        End If
        'Remove no longer existing root entities from child entity lists that support cascaded removal
        For Each lReference In lInformation.References
            ' Entries in cascaded-removal child lists whose root entity no longer exists are
            ' dropped instead of failing the save. Such references are never part of
            ' RequiredReferences.
            If lReference.CascadedRemoval = True AndAlso lReference.ChildEntityList IsNot Nothing AndAlso ReadEntityCountFromDatabase(lReference.ReferencedEntity.GetType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, lReference.ReferencedEntity.Id)) <> 1 Then
                lReference.ChildEntityList.Entities.Remove(lReference.ReferencedEntity)
            End If
        Next
        ' Normal saves get a new version, so anyone still holding the old state fails the version
        ' check. Patches keep the version, so holders of the entity can still save it afterwards.
        If lInformation.Type = RootEntityPersistenceType.Normal Then lInformation.Entity.Version = Guid.NewGuid
        'Insert or update the entity
        If ReadEntityCountFromDatabase(lInformation.Entity.GetType, New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, lInformation.Entity.Id)) = 0 Then
            Using lCommand = GetCommand("INSERT INTO [Entity] ([Id], [Type]) VALUES (@Id, @Type)")
                With lCommand
                    .Parameters.AddWithValue("Id", lInformation.Entity.Id.ToString())
                    .Parameters.AddWithValue("Type", lInformation.Entity.GetType.Name)
                    .ExecuteNonQuery()
                    Monitoring.Instance.IncrementDbInsertOperation("Entity")
                End With
            End Using
            Using lCommand = GetCommand("INSERT INTO [Content] ([EntityId], [Content]) VALUES (@EntityId, @Content)")
                lContent = WriteEntity(lInformation.Entity)
                With lCommand
                    .Parameters.AddWithValue("EntityId", lInformation.Entity.Id.ToString())
                    .Parameters.AddWithValue("Content", lContent)
                    .ExecuteNonQuery()
                    Monitoring.Instance.IncrementDbBytesInserted(lContent.Length)
                    Monitoring.Instance.IncrementDbInsertOperation("Content")
                End With
            End Using
        Else
            Using lCommand = GetCommand("UPDATE [Content] SET [Content]=@Content WHERE [EntityId]=@EntityId")
                lContent = WriteEntity(lInformation.Entity)
                With lCommand
                    .Parameters.AddWithValue("EntityId", lInformation.Entity.Id.ToString())
                    .Parameters.AddWithValue("Content", lContent)
                    .ExecuteNonQuery()
                    Monitoring.Instance.IncrementDbBytesUpdated(lContent.Length)
                    Monitoring.Instance.IncrementDbUpdateOperation("Content")
                End With
            End Using
        End If
        'Rewrite the references
        DeleteReferences(lInformation.Entity.Id)
        ' References are deleted and written again in full, so a reference dropped from the entity
        ' also disappears from the table. Only root references get rows; components are stored
        ' inside the content.
        For Each lReference In lInformation.References
            If lReference.ReferenceType = EntityReferenceType.Root Then
                ' The container is the property name for property references and the child entity
                ' list name otherwise.
                InsertReference(lInformation.Entity.Id, lInformation.Entity.TypeName, lReference.ReferencingEntity.Id, lReference.ReferencingEntity.TypeName, _
                                If(lReference.ReferenceContainerType = EntityReferenceContainerType.EntityProperty, lReference.EntityProperty.Name, lReference.ChildEntityList.Name), _
                                lReference.ReferencedEntity.Id, lReference.ReferencedEntity.TypeName, lReference.CascadedDeletion, lReference.CascadedRemoval)
            End If
        Next
        'Rewrite the indices
        DeleteIndices(lInformation.Entity.Id)
        ' Index rows are rewritten in full as well: one row per indexed property, and one row per
        ' child of an indexed list under the list's name, which ChildEntityListQueryCondition
        ' joins on.
        For Each lProperty In lInformation.Entity.GetProperties
            If lProperty.HasFeature(EntityPropertyFeature.Indexed) = True Then InsertIndex(lInformation.Entity.Id, lProperty.Name, lProperty.Value)
        Next
        For Each lChildEntityList In lInformation.Entity.GetChildEntityLists
            If lChildEntityList.HasFeature(ChildEntityListFeature.Indexed) = True Then
                For Each lChildEntity In lChildEntityList.Entities
                    InsertIndex(lInformation.Entity.Id, lChildEntityList.Name, lChildEntity)
                Next
            End If
        Next
        'Update the memory cache
        If IsMemoryCachedType(lInformation.Entity.GetType) = True Then MemoryCache.CacheEntity(lInformation.Entity)
        Return RepositoryOperationResult.FromSuccess
    End Function
    
    ''' <summary>Deletes a root entity and all root entities that are deleted with it in cascade within the current transaction.</summary>
    ''' <param name="pEntity">The root entity to be deleted.</param>
    Private Function DeleteInternally(ByVal pEntity As RootEntity) As RepositoryOperationResult
        Dim lExistingEntity As RootEntity = Nothing
        Dim lReferencingEntity As RootEntity = Nothing
        Dim lDeletedEntities As New EntityList(Of RootEntity)
        ReadCache.Clear()
        lExistingEntity = ReadEntityFromCacheOrDatabase(pEntity.GetType, pEntity.Id)
        ' Deleting an entity that is not stored succeeds without doing anything.
        If lExistingEntity Is Nothing Then Return RepositoryOperationResult.FromSuccess
        'Collect the entity and all entities that are deleted in cascade
        lDeletedEntities.Add(lExistingEntity)
        ' The complete cascaded set is collected before any row is removed, so the reference check
        ' below sees every entity that is about to go.
        For Each lCascadedDeletedEntity In GetCascadedDeletedEntities(lExistingEntity)
            lDeletedEntities.Add(lCascadedDeletedEntity)
        Next
        'Cancel the deletion if another entity references one of the deleted entities
        For Each lDeletedEntity In lDeletedEntities
            ' Rows with cascaded deletion or cascaded removal are excluded, because those
            ' referencing entities are either deleted as well or have the entry removed below. Any
            ' other referencing root entity outside the deleted set blocks the whole deletion.
            Using lCommand = GetCommand("SELECT [ReferencingRootEntityId] FROM [Reference] WHERE [ReferencedEntityId]=@Id AND [CascadedDeletion]=@False AND [CascadedRemoval]=@False")
                With lCommand
                    .Parameters.AddWithValue("Id", lDeletedEntity.Id.ToString())
                    .Parameters.AddWithValue("False", False)
                    Using lReader = .ExecuteReader()
                        With lReader
                            Do While .Read
                                If lDeletedEntities.Contains(New Guid(.Item("ReferencingRootEntityId").ToString())) = False Then
                                    RollbackTransaction()
                                    Return RepositoryOperationResult.FromEntityCannotBeDeletedDueToReference
                                End If
                            Loop
                        End With
                    End Using
                End With
                Monitoring.Instance.IncrementDbSelectOperation("Reference")
            End Using
        Next
        For Each lDeletedEntity In lDeletedEntities
            'Remove the deleted entity from child entity lists of referencing entities that support cascaded removal
            Using lCommand = GetCommand("SELECT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityId]=@ReferencedEntityId AND [CascadedRemoval]=@True")
                With lCommand
                    .Parameters.AddWithValue("ReferencedEntityId", lDeletedEntity.Id.ToString())
                    .Parameters.AddWithValue("True", True)
                End With
                Using lReader = lCommand.ExecuteReader()
                    Do While lReader.Read
                        ' Entities that are themselves being deleted are not patched.
                        If lDeletedEntities.Contains(New Guid(lReader.Item("ReferencingRootEntityId").ToString())) = True Then Continue Do
                        lReferencingEntity = ReadEntityFromCacheOrDatabase(EntityModel.GetEntityDefinition(lReader.Item("ReferencingRootEntityType").ToString).EntityType, New Guid(lReader.Item("ReferencingRootEntityId").ToString()))
                        For Each lReference In lReferencingEntity.GetReferences(lDeletedEntity)
                            If lReference.CascadedRemoval = True AndAlso lReference.ChildEntityList IsNot Nothing Then lReference.ChildEntityList.Entities.Remove(lDeletedEntity)
                        Next
                        ' Patch mode keeps the referencing entity's version and its insert-only
                        ' values.
                        PersistInternally(lReferencingEntity, RootEntityPersistenceType.Patch)
                    Loop
                End Using
                Monitoring.Instance.IncrementDbSelectOperation("Reference")
            End Using
            'Delete the entity
            DeleteReferences(lDeletedEntity.Id)
            DeleteIndices(lDeletedEntity.Id)
            Using lCommand = GetCommand("DELETE FROM [Content] WHERE [EntityId]=@Id")
                With lCommand
                    .Parameters.AddWithValue("Id", lDeletedEntity.Id.ToString())
                    .ExecuteNonQuery()
                End With
            End Using
            Monitoring.Instance.IncrementDbDeleteOperation("Content")
            Using lCommand = GetCommand("DELETE FROM [Entity] WHERE [Id]=@Id")
                With lCommand
                    .Parameters.AddWithValue("Id", lDeletedEntity.Id.ToString())
                    .ExecuteNonQuery()
                End With
            End Using
            Monitoring.Instance.IncrementDbDeleteOperation("Entity")
            'Update the memory cache
            If IsMemoryCachedType(lDeletedEntity.GetType) = True Then MemoryCache.UncacheEntity(lDeletedEntity)
        Next
        Return RepositoryOperationResult.FromSuccess
    End Function
    
    ''' <summary>Patches specific properties of a root entity or its referenced entities within the current transaction.</summary>
    ''' <param name="pEntity">The root entity to be patched.</param>
    ''' <param name="pPatchInstructions">The patch instructions.</param>
    Private Function PatchInternally(ByVal pEntity As RootEntity, ByVal ParamArray pPatchInstructions As EntityPropertyPatchInstruction()) As RepositoryOperationResult
        Dim lExistingEntity As RootEntity = Nothing
        Dim lPatchedEntity As Entity = Nothing
        Dim lProperty As EntityProperty = Nothing
        Dim lResult As RepositoryOperationResult = Nothing
        ReadCache.Clear()
        lExistingEntity = ReadEntityFromCacheOrDatabase(pEntity.GetType, pEntity.Id)
        ' A patch requires a stored entity. The patch is applied to the stored state, not to
        ' pEntity, so any other unsaved changes on pEntity are not written.
        If lExistingEntity Is Nothing Then Throw New Exception("The root entity to be patched does not exist in the repository.")
        For Each lPatchInstruction In pPatchInstructions
            'Find the entity to be patched
            lPatchedEntity = Nothing
            ' An instruction may target the root itself or an entity reached through its
            ' references. Instructions whose entity cannot be found are skipped without an error.
            If lPatchInstruction.EntityId = pEntity.Id Then
                lPatchedEntity = lExistingEntity
            Else
                For Each lReference In lExistingEntity.GetReferences
                    If lReference.ReferencedEntity IsNot Nothing AndAlso lReference.ReferencedEntity.Id = lPatchInstruction.EntityId Then
                        lPatchedEntity = lReference.ReferencedEntity
                        Exit For
                    End If
                Next
            End If
            If lPatchedEntity Is Nothing Then Continue For
            'Patch the property
            lProperty = lPatchedEntity.GetProperty(lPatchInstruction.PropertyName)
            If lProperty Is Nothing Then Throw New Exception("The property '" & lPatchInstruction.PropertyName & "' of entity type '" & lPatchedEntity.GetType.Name & "' does not exist.")
            ' Only properties marked InsertedOnly can be patched; any other property throws. Patch
            ' mode in PersistInternally does not restore insert-only values, so the patched values
            ' are kept.
            If lProperty.HasFeature(EntityPropertyFeature.InsertedOnly) = False Then Throw New Exception("The property '" & lPatchInstruction.PropertyName & "' of entity type '" & lPatchedEntity.GetType.Name & "' cannot be patched.")
            lPatchedEntity.SetPropertyValue(lPatchInstruction.PropertyName, lPatchInstruction.PropertyValue)
        Next
        ' The entity read above carries the stored version, so the version check in
        ' PersistInternally passes.
        lResult = PersistInternally(lExistingEntity, RootEntityPersistenceType.Patch)
        If lResult.Success = False Then Return lResult
        Return RepositoryOperationResult.FromSuccess
    End Function
    
    ''' <summary>Executes a batch of repository operations and stops at the first failed operation.</summary>
    ''' <param name="pOperations">The repository operations to be executed.</param>
    Private Function BatchInternally(ByVal ParamArray pOperations As RepositoryOperation()) As RepositoryOperationResult
        ' Runs the operations in order and returns the first failure, so later operations do not
        ' run. Operation types other than the three known ones are ignored.
        Dim lResult As RepositoryOperationResult = Nothing
        Try
            For Each lOperation In pOperations
                ' Each operation starts with an empty read cache so that it sees the rows written
                ' by earlier operations of the same batch.
                ReadCache.Clear()
                Select Case lOperation.GetType
                    Case GetType(PersistRepositoryOperation)
                        lResult = PersistInternally(lOperation.Entity, RootEntityPersistenceType.Normal)
                        If lResult.Success = False Then Return lResult
                    Case GetType(DeleteRepositoryOperation)
                        lResult = DeleteInternally(lOperation.Entity)
                        If lResult.Success = False Then Return lResult
                    Case GetType(PatchRepositoryOperation)
                        lResult = PatchInternally(lOperation.Entity, CType(lOperation, PatchRepositoryOperation).PatchInstructions)
                        If lResult.Success = False Then Return lResult
                End Select
            Next
            Return RepositoryOperationResult.FromSuccess
        Catch ex As Exception
            ' Exceptions become a failed result so that Batch can still roll back.
            Return RepositoryOperationResult.FromException(ex)
        End Try
    End Function
    
    Private Function IsMemoryCachedType(ByVal pType As Type) As Boolean
        Return MemoryCachedTypes.Contains(pType)
    End Function
    
    Private Function IsMemoryCachedType(ByVal pTypeName As String) As Boolean
        Return MemoryCachedTypeNames.Contains(pTypeName)
    End Function
    
    ''' <summary>Assures that a memory-cached entity type references only memory-cached root entity types.</summary>
    ''' <param name="pEntityType">The entity type to be validated.</param>
    ''' <param name="pValidatedEntityTypes">The entity types that have already been validated.</param>
    Private Sub ValidateMemoryCachedType(ByVal pEntityType As Type, ByVal pValidatedEntityTypes As List(Of Type))
        For Each lType In EntityModel.GetEntityDefinition(pEntityType).AssignableEntityTypes
            If pValidatedEntityTypes.Contains(lType) = True Then Continue For
            pValidatedEntityTypes.Add(lType)
            For Each lPropertyDefinition In EntityModel.GetEntityDefinition(pEntityType).PropertyDefinitions
                If lPropertyDefinition.IsReference = False Then Continue For
                Select Case lPropertyDefinition.ReferenceType
                    Case EntityReferenceType.Root
                        If IsMemoryCachedType(lPropertyDefinition.ValueType) = False Then Throw New Exception("The entity type '" & lType.Name & "' is cached and references entity type '" & lPropertyDefinition.ValueType.Name & "' as master or leader reference, which is not cached. This is not allowed.")
                    Case EntityReferenceType.Component
                        ValidateMemoryCachedType(lType, pValidatedEntityTypes)
                End Select
            Next
            For Each lChildEntityListDefinition In EntityModel.GetEntityDefinition(pEntityType).ChildEntityListDefinitions
                Select Case lChildEntityListDefinition.ReferenceType
                    Case EntityReferenceType.Root
                        If IsMemoryCachedType(lChildEntityListDefinition.ChildEntityType) = False Then Throw New Exception("The entity type '" & lType.Name & "' is cached and references entity type '" & lChildEntityListDefinition.ChildEntityType.Name & "' which is a root entity type that is not cached. This is not allowed.")
                    Case EntityReferenceType.Component
                        ValidateMemoryCachedType(lType, pValidatedEntityTypes)
                End Select
            Next
        Next
    End Sub
    
    ''' <summary>Creates a backup of the repository file.</summary>
    ''' <param name="pFilePath">The file path of the backup file.</param>
    ''' <param name="pFileName">The name of the repository file within the ZIP file.</param>
    ''' <param name="pCompressToZipFile">Indicates whether the backup shall be compressed to a ZIP file.</param>
    Friend Sub Backup(ByVal pFilePath As String, ByVal pFileName As String, ByVal pCompressToZipFile As Boolean)
        Dim lTemporaryFilePath As String = RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString & ".bak"
        Using CreateWriteContext()
            If pCompressToZipFile = True Then
                ' The repository file is copied to a temporary file, and the ZIP entry is made
                ' from that copy. The Finally block deletes the copy whether zipping succeeds or
                ' throws.
                File.Copy(FilePath, lTemporaryFilePath, True)
                Try
                    Using lZipArchive As New ZipArchive(String.Empty, True, ZipArchive.BackingMode.FileBacked, pFilePath)
                        Using lStream As New FileStream(lTemporaryFilePath, FileMode.Open, FileAccess.Read)
                            lZipArchive.AddEntry(pFileName, lStream)
                            lZipArchive.Save()
                            ' Leaving here means the plain copy below is made only when no ZIP
                            ' file was requested; the Finally block still runs.
                            Exit Sub
                        End Using
                    End Using
                Finally
                    File.Delete(lTemporaryFilePath)
                End Try
            End If
            File.Copy(FilePath, pFilePath, True)
        End Using
    End Sub
    
    Protected Overrides Function ConvertToIndexValue(ByVal pValue As Object) As String
        ' Root entities are indexed and queried by their Id, so a condition on a reference
        ' property compares against the referenced entity's Id.
        If pValue IsNot Nothing AndAlso TypeOf pValue Is RootEntity Then Return ConvertToIndexValue(CType(pValue, RootEntity).Id)
        Return MyBase.ConvertToIndexValue(pValue)
    End Function
    
    Private Function GetCascadedDeletedEntities(ByVal pEntity As RootEntity) As EntityList(Of RootEntity)
        Dim lCascadedDeletedEntities As New EntityList(Of RootEntity)
        CollectCascadedDeletedEntities(pEntity, lCascadedDeletedEntities)
        Return lCascadedDeletedEntities
    End Function
    
    ''' <summary>
    ''' Depth first: each entity that references pEntity with cascaded deletion is added, followed
    ''' by its own cascaded referencers. The Contains check stops the recursion on reference cycles.
    ''' </summary>
    Private Sub CollectCascadedDeletedEntities(ByVal pEntity As RootEntity, ByVal pCascadedDeletedEntities As EntityList(Of RootEntity))
        Dim lReferencingRootEntityId As Guid = Guid.Empty
        Using lCommand = GetCommand("SELECT [ReferencingRootEntityId], [ReferencingRootEntityType] FROM [Reference] WHERE [ReferencedEntityId]=@ReferencedEntityId AND [CascadedDeletion]=@True")
            With lCommand
                .Parameters.AddWithValue("ReferencedEntityId", pEntity.Id.ToString())
                .Parameters.AddWithValue("True", True)
            End With
            Using lReader = lCommand.ExecuteReader()
                Do While lReader.Read
                    lReferencingRootEntityId = New Guid(lReader.Item("ReferencingRootEntityId").ToString())
                    If pCascadedDeletedEntities.Contains(lReferencingRootEntityId) = True Then Continue Do
                    pCascadedDeletedEntities.Add(ReadEntityFromCacheOrDatabase(EntityModel.GetEntityDefinition(lReader.Item("ReferencingRootEntityType").ToString).EntityType, lReferencingRootEntityId))
                    CollectCascadedDeletedEntities(pCascadedDeletedEntities.Last, pCascadedDeletedEntities)
                Loop
            End Using
            Monitoring.Instance.IncrementDbSelectOperation("Reference")
        End Using
    End Sub
    
    Private Function ReadEntity(ByVal pContent As Byte(), Optional ByVal pEntity As RootEntity = Nothing, Optional ByVal pParameters As Dictionary(Of String, Object) = Nothing) As RootEntity
        Using lStream As New MemoryStream(pContent)
            Using lReader As New BinaryReader(lStream)
                Return CType(ReadEntity(lReader, pEntity, If(pParameters Is Nothing, New Dictionary(Of String, Object), pParameters)), RootEntity)
            End Using
        End Using
    End Function
    
    ''' <summary>
    ''' Layout of one entity: a 16-byte Id, the type name, an Int32 property count followed by the
    ''' properties, then an Int32 child list count followed by the lists. WriteEntity writes the
    ''' same order. When pEntity is given, the stored Id and type are read only to advance the
    ''' stream, and pEntity keeps its own.
    ''' </summary>
    Private Function ReadEntity(ByVal pReader As BinaryReader, Optional ByVal pEntity As Entity = Nothing, Optional ByVal pParameters As Dictionary(Of String, Object) = Nothing) As Entity
        Dim lEntity As Entity = Nothing
        Dim lId As Guid = Guid.Empty
        Dim lTypeName As String = String.Empty
        With pReader
            lId = New Guid(.ReadBytes(16))
            lTypeName = .ReadString
            lEntity = pEntity
            If lEntity Is Nothing Then
                lEntity = EntityModel.CreateEntity(lTypeName)
                lEntity.Id = lId
            End If
            ' The loop bound is read once from the stream; a count of zero reads no properties.
            For lIndex = 1 To .ReadInt32
                ReadEntityProperty(pReader, lEntity, If(pParameters Is Nothing, New Dictionary(Of String, Object), pParameters))
            Next
            For lIndex = 1 To .ReadInt32
                ReadEntityChildEntityList(pReader, lEntity, If(pParameters Is Nothing, New Dictionary(Of String, Object), pParameters))
            Next
        End With
        Return lEntity
    End Function
    
    Private Sub ReadEntityProperty(ByVal pReader As BinaryReader, ByVal pEntity As Entity, ByVal pParameters As Dictionary(Of String, Object))
        Dim lProperty As EntityProperty = Nothing
        Dim lPropertyName As String = String.Empty
        Dim lValue As Object = Nothing
        lPropertyName = pReader.ReadString
        If pEntity.Definition.HasProperty(lPropertyName) = True Then lProperty = pEntity.GetProperty(lPropertyName)
        ' The value is read even when the property no longer exists, because nothing in the stream
        ' gives its length; skipping the read would leave the reader inside the value, and every
        ' field after it would be misread.
        lValue = ReadEntityPropertyValue(pReader, pParameters)
        'Ignore values of properties that no longer exist
        If lProperty Is Nothing Then Exit Sub
        ' Values come back from their stored forms: enums from their underlying number, enum
        ' arrays element by element, EncryptedString from its encrypted text, TimeZoneInfo from
        ' its Id, CultureInfo from its name, ExecutionLog from bytes, and the neutral date types
        ' from a DateTime.
        If lValue Is Nothing Then
            pEntity.SetPropertyValue(lPropertyName, Nothing)
        ElseIf lProperty.Definition.ValueType.IsEnum Then
            pEntity.SetPropertyValue(lPropertyName, [Enum].ToObject(lProperty.Definition.ValueType, lValue))
        ElseIf lProperty.Definition.ValueType.IsArray AndAlso lProperty.Definition.ValueType.GetElementType.IsEnum Then
            pEntity.SetPropertyValue(lPropertyName, DataSupporter.ConvertToArray(CType(lValue, Array), lProperty.Definition.ValueType.GetElementType))
        ElseIf lProperty.Definition.ValueType Is GetType(EncryptedString) Then
            pEntity.SetPropertyValue(lPropertyName, EncryptedString.FromEncryptedText(CStr(lValue)))
        ElseIf lProperty.Definition.ValueType Is GetType(TimeZoneInfo) Then
            ' Throws if the stored time zone Id is not known on this machine.
            pEntity.SetPropertyValue(lPropertyName, TimeZoneInfo.FindSystemTimeZoneById(lValue.ToString))
        ElseIf lProperty.Definition.ValueType Is GetType(Globalization.CultureInfo) Then
            ' Throws for a culture name unknown to this machine.
            pEntity.SetPropertyValue(lPropertyName, Globalization.CultureInfo.GetCultureInfo(lValue.ToString))
        ElseIf lProperty.Definition.ValueType Is GetType(ExecutionLog) Then
            pEntity.SetPropertyValue(lPropertyName, ExecutionLog.DeserializeFromByteArray(CType(lValue, Byte())))
        ElseIf lProperty.Definition.ValueType Is GetType(NeutralDateTime) Then
            pEntity.SetPropertyValue(lPropertyName, New NeutralDateTime(DirectCast(lValue, DateTime)))
        ElseIf lProperty.Definition.ValueType Is GetType(NeutralDayDateTime) Then
            pEntity.SetPropertyValue(lPropertyName, New NeutralDayDateTime(DirectCast(lValue, DateTime)))
        ElseIf lProperty.Definition.ValueType Is GetType(NeutralMinuteDateTime) Then
            pEntity.SetPropertyValue(lPropertyName, New NeutralMinuteDateTime(DirectCast(lValue, DateTime)))
        Else
            pEntity.SetPropertyValue(lPropertyName, lValue)
        End If
    End Sub
    
    Protected Overrides Function ReadEntityPropertyValue(ByVal pReader As BinaryReader, ByVal pParameters As Dictionary(Of String, Object)) As Object
        Dim lTypeIndicator As TypeIndicator = TypeIndicator.ByteType
        Dim lId As Guid = Guid.Empty
        Dim lType As Type = Nothing
        Dim lTypeName As String = String.Empty
        With pReader
            ' A leading True stands for Nothing, and no further bytes follow, matching
            ' WriteEntityPropertyValue.
            If .ReadBoolean = True Then Return Nothing
            lTypeIndicator = CType(.ReadByte, TypeIndicator)
            Select Case lTypeIndicator
                Case TypeIndicator.RootEntityType
                    ' A root reference is stored as its type name followed by a 16-byte Id, never
                    ' with its content; the entity itself is loaded separately.
                    lTypeName = .ReadString
                    lId = New Guid(.ReadBytes(16))
                    lType = EntityModel.GetEntityDefinition(lTypeName).EntityType
                    'Resolve the referenced root entity through a resolver, if one has been specified
                    If pParameters.ContainsKey("RootEntityResolver") = True Then Return CType(pParameters("RootEntityResolver"), [Delegate]).DynamicInvoke(lType, lId)
                    Return ReadEntityFromCacheOrDatabase(lType, lId)
                Case TypeIndicator.ComponentEntityType
                    ' A component is stored inline in full, with the same layout as a root entity.
                    Return ReadEntity(pReader, Nothing, pParameters)
            End Select
            Return ReadNonReferenceEntityPropertyValue(lTypeIndicator, pReader, pParameters)
        End With
    End Function
    
    Private Sub ReadEntityChildEntityList(ByVal pReader As BinaryReader, ByVal pEntity As Entity, ByVal pParameters As Dictionary(Of String, Object))
        Dim lEntity As Entity = Nothing
        Dim lId As Guid = Guid.Empty
        Dim lType As Type = Nothing
        Dim lTypeName As String = String.Empty
        Dim lEntities As IEntityList = Nothing
        Dim lChildEntityList As ChildEntityList = Nothing
        Dim lCount As Integer = Integer.MinValue
        Dim lName As String = String.Empty
        Dim lTypeIndicator As TypeIndicator = TypeIndicator.ByteType
        With pReader
            lName = .ReadString
            lTypeIndicator = CType(.ReadByte, TypeIndicator)
            ' Layout: list name, reference kind marker, Int32 count, then for each item a null
            ' flag followed either by type name and Id (root) or by the inline entity (component).
            lCount = .ReadInt32
            lChildEntityList = pEntity.GetChildEntityList(lName)
            lEntities = lChildEntityList.Entities
            Select Case lTypeIndicator
                Case TypeIndicator.RootEntityType
                    For lIndex = 1 To lCount
                        If .ReadBoolean = True Then
                            lEntities.Add(Nothing)
                        Else
                            lTypeName = .ReadString
                            lType = EntityModel.GetEntityDefinition(lTypeName).EntityType
                            lId = New Guid(.ReadBytes(16))
                            ' With a resolver, as in UnpackEntities, references are resolved by
                            ' the resolver and not by the repository.
                            If pParameters.ContainsKey("RootEntityResolver") = True Then
                                lEntity = CType(CType(pParameters("RootEntityResolver"), [Delegate]).DynamicInvoke(lType, lId), Entity)
                            Else
                                lEntity = ReadEntityFromCacheOrDatabase(lType, lId)
                            End If
                            ' A missing referenced root entity is kept as Nothing only in lists
                            ' with cascaded removal; in any other list it throws.
                            If lEntity Is Nothing AndAlso lChildEntityList IsNot Nothing AndAlso lChildEntityList.HasFeature(ChildEntityListFeature.CascadedRemoval) = False Then
                                Throw New Exception("An inconsistency has been detected in the repository: entity of type '" & pEntity.GetType.Name & "' with ID '" & pEntity.Id.ToString() & "' has a reference to a root entity of type '" & lTypeName & "' with ID '" & lId.ToString() & "' in child entity list '" & lName & "' which does not support cascaded removal, but the referenced entity does not exist in the repository.")
                            End If
                            lEntities.Add(lEntity)
                        End If
                    Next
                Case TypeIndicator.ComponentEntityType
                    For lIndex = 1 To lCount
                        If .ReadBoolean = True Then
                            lEntities.Add(Nothing)
                        Else
                            lEntities.Add(ReadEntity(pReader, Nothing, pParameters))
                        End If
                    Next
            End Select
        End With
    End Sub
    
    Private Function WriteEntity(ByVal pEntity As RootEntity) As Byte()
        Using lStream As New MemoryStream
            Using lWriter As New BinaryWriter(lStream)
                WriteEntity(pEntity, lWriter)
            End Using
            ' ToArray is called after the writer has been disposed, which closes the stream;
            ' MemoryStream.ToArray still returns the data of a closed stream.
            Return lStream.ToArray
        End Using
    End Function
    
    Private Sub WriteEntity(ByVal pEntity As Entity, ByVal pWriter As BinaryWriter)
        Dim lProperties As IEnumerable(Of EntityProperty) = Nothing
        Dim lChildEntityLists As IEnumerable(Of ChildEntityList) = Nothing
        With pWriter
            .Write(pEntity.Id.ToByteArray)
            .Write(pEntity.GetType.Name)
            lProperties = pEntity.GetProperties
            .Write(lProperties.Count)
            For Each lProperty In lProperties
                WriteEntityProperty(lProperty, pWriter)
            Next
            lChildEntityLists = pEntity.GetChildEntityLists
            .Write(lChildEntityLists.Count)
            For Each lChildEntityList In lChildEntityLists
                WriteChildEntityList(lChildEntityList, pWriter)
            Next
        End With
    End Sub
    
    Private Sub WriteEntityProperty(ByVal pProperty As EntityProperty, ByVal pWriter As BinaryWriter)
        pWriter.Write(pProperty.Name)
        If pProperty.Value Is Nothing Then
            WriteEntityPropertyValue(Nothing, pWriter)
        ElseIf pProperty.Definition.ValueType.IsEnum Then
            WriteEntityPropertyValue(Convert.ChangeType(pProperty.Value, pProperty.Definition.ValueType.GetEnumUnderlyingType), pWriter)
        ElseIf pProperty.Definition.ValueType.IsArray AndAlso pProperty.Definition.ValueType.GetElementType.IsEnum Then
            WriteEntityPropertyValue(DataSupporter.ConvertToArray(CType(pProperty.Value, Array), pProperty.Definition.ValueType.GetElementType.GetEnumUnderlyingType), pWriter)
        ElseIf pProperty.Definition.ValueType Is GetType(EncryptedString) Then
            WriteEntityPropertyValue(CType(pProperty.Value, EncryptedString).EncryptedText, pWriter)
        ElseIf pProperty.Definition.ValueType Is GetType(TimeZoneInfo) Then
            WriteEntityPropertyValue(CType(pProperty.Value, TimeZoneInfo).Id, pWriter)
        ElseIf pProperty.Definition.ValueType Is GetType(Globalization.CultureInfo) Then
            WriteEntityPropertyValue(CType(pProperty.Value, Globalization.CultureInfo).Name, pWriter)
        ElseIf pProperty.Definition.ValueType Is GetType(ExecutionLog) Then
            WriteEntityPropertyValue(CType(pProperty.Value, ExecutionLog).SerializeToByteArray, pWriter)
        Else
            WriteEntityPropertyValue(pProperty.Value, pWriter)
        End If
    End Sub
    
    Protected Overrides Sub WriteEntityPropertyValue(ByVal pValue As Object, ByVal pWriter As BinaryWriter)
        With pWriter
            If pValue Is Nothing Then
                .Write(True)
                Exit Sub
            End If
            .Write(False)
            If TypeOf pValue Is Entity Then
                ' The marker byte written below is read back as the type indicator in
                ' ReadEntityPropertyValue and must match the indicator checked there.
                ' WriteChildEntityList uses the same pair of markers.
                If TypeOf pValue Is RootEntity Then
                    'Write a reference to the root entity
                    .Write(CByte(30))
                    .Write(pValue.GetType.Name)
                    .Write(CType(pValue, RootEntity).Id.ToByteArray)
                    Exit Sub
                End If
                'Write the component entity itself
                .Write(CByte(31))
                WriteEntity(CType(pValue, Entity), pWriter)
                Exit Sub
            End If
            WriteNonReferenceEntityPropertyValue(pValue, pWriter)
        End With
    End Sub
    
    Private Sub WriteChildEntityList(ByVal pChildEntityList As ChildEntityList, ByVal pWriter As BinaryWriter)
        With pWriter
            .Write(pChildEntityList.Name)
            Select Case pChildEntityList.Definition.ReferenceType
                Case EntityReferenceType.Root
                    .Write(CByte(30))
                Case EntityReferenceType.Component
                    .Write(CByte(31))
            End Select
            .Write(pChildEntityList.Entities.Count)
            Select Case pChildEntityList.Definition.ReferenceType
                Case EntityReferenceType.Root
                    For Each lEntity In pChildEntityList.Entities
                        If lEntity Is Nothing Then
                            .Write(True)
                        Else
                            .Write(False)
                            .Write(lEntity.GetType.Name)
                            .Write(lEntity.Id.ToByteArray)
                        End If
                    Next
                Case EntityReferenceType.Component
                    For Each lEntity In pChildEntityList.Entities
                        If lEntity Is Nothing Then
                            .Write(True)
                        Else
                            .Write(False)
                            WriteEntity(lEntity, pWriter)
                        End If
                    Next
            End Select
        End With
    End Sub
    
    ''' <summary>Packs root entities and all root entities they reference into a byte array.</summary>
    ''' <param name="pEntities">The root entities to be packed.</param>
    Friend Function PackEntities(ByVal pEntities As IEnumerable(Of RootEntity)) As Byte()
        ' Layout: Int32 count with the type name and Id of each requested entity, Int32 count with
        ' the type name and Id of each packed entity, then the content of every packed entity in
        ' that same order. UnpackEntities depends on this order.
        Dim lPackedEntities As New EntityList(Of RootEntity)
        Using lStream As New MemoryStream
            Using lWriter As New BinaryWriter(lStream)
                With lWriter
                    'Collect the entities and all referenced root entities
                    For Each lEntity In pEntities
                        ' The packed set holds the requested entities and every root entity they
                        ' reach through root references, each once; if A and B both reference C,
                        ' three entities are packed.
                        CollectPackedEntities(lEntity, lPackedEntities)
                    Next
                    'Write the types and IDs of the requested entities
                    .Write(pEntities.Count)
                    For Each lEntity In pEntities
                        .Write(lEntity.TypeName)
                        .Write(lEntity.Id.ToByteArray)
                    Next
                    'Write the types and IDs of all packed entities
                    .Write(lPackedEntities.Count)
                    For Each lPackedEntity In lPackedEntities
                        .Write(lPackedEntity.TypeName)
                        .Write(lPackedEntity.Id.ToByteArray)
                    Next
                    'Write the contents of all packed entities
                    For Each lPackedEntity In lPackedEntities
                        WriteEntity(lPackedEntity, lWriter)
                    Next
                End With
            End Using
            Return lStream.ToArray
        End Using
    End Function
    
    Private Sub CollectPackedEntities(ByVal pEntity As RootEntity, ByVal pPackedEntities As EntityList(Of RootEntity))
        ' This check also stops the recursion on reference cycles.
        If pPackedEntities.Contains(pEntity) = True Then Exit Sub
        pPackedEntities.Add(pEntity)
        For Each lReference In pEntity.GetReferences(EntityReferenceType.Root)
            CollectPackedEntities(CType(lReference.ReferencedEntity, RootEntity), pPackedEntities)
        Next
    End Sub
    
    ''' <summary>Unpacks root entities that have been packed by <see cref="PackEntities"/>.</summary>
    ''' <param name="pContent">The packed content.</param>
    Friend Function UnpackEntities(ByVal pContent As Byte()) As EntityList(Of RootEntity)
        Dim lUnpackedEntities As New EntityList(Of RootEntity)
        Dim lId As Guid = Guid.Empty
        Dim lTypeName As String = String.Empty
        Dim lRequestedEntityIds As New List(Of Guid)
        Dim lResult As New EntityList(Of RootEntity)
        Dim lParameters As New Dictionary(Of String, Object)
        Using lStream As New MemoryStream(pContent)
            Using lReader As New BinaryReader(lStream)
                With lReader
                    'Read the IDs of the requested entities
                    For lIndex = 1 To .ReadInt32
                        ' Type names of the requested entities are read only to advance the
                        ' stream; the Ids alone select the result.
                        lTypeName = .ReadString
                        lId = New Guid(.ReadBytes(16))
                        lRequestedEntityIds.Add(lId)
                    Next
                    'Create all packed entities
                    For lIndex = 1 To .ReadInt32
                        lTypeName = .ReadString
                        lId = New Guid(.ReadBytes(16))
                        ' All entities are created before any content is read, so references to
                        ' entities further down the pack resolve to these instances.
                        lUnpackedEntities.Add(CType(EntityModel.CreateEntity(lTypeName), RootEntity))
                        lUnpackedEntities.Last.Id = lId
                    Next
                    'Resolve root entity references among the packed entities
                    lParameters.Add("RootEntityResolver", Function(pType As Type, pId As Guid) As RootEntity
                                                              ' References are resolved only within the pack, by
                                                              ' Id and exact type; a reference to an entity that
                                                              ' was not packed throws.
                                                              For Each lCandidate In lUnpackedEntities
                                                                  If lCandidate.Id = pId AndAlso lCandidate.GetType Is pType Then Return lCandidate
                                                              Next
                                                              Throw New Exception("A root entity could not be found when unpacking entities.")
                                                          End Function)
                    'Read the contents of all packed entities
                    For Each lEntity In lUnpackedEntities
                        ReadEntity(lReader, lEntity, lParameters)
                    Next
                    'Return only the requested entities
                    For Each lEntity In lUnpackedEntities
                        ' The result follows pack order, not the requested order, and holds each
                        ' entity once.
                        If lRequestedEntityIds.Contains(lEntity.Id) = True Then lResult.Add(lEntity)
                    Next
                End With
            End Using
        End Using
        Return lResult
    End Function
    
    Protected Overrides Sub OnOpen()
        MyBase.OnOpen()
        ' Cleared so that instances read over an earlier connection are not handed out again.
        ReadCache.Clear()
    End Sub
    
    Protected Overrides Sub OnClose()
        MyBase.OnClose()
        ReadCache.Clear()
    End Sub
    
    Protected Overrides Sub OnBeginTransaction()
        ' The memory cache follows the database transaction, so cached changes made by a failed
        ' batch are undone along with the rows.
        MemoryCache.BeginTransaction()
    End Sub
    
    Protected Overrides Sub OnCommitTransaction()
        MemoryCache.CommitTransaction()
    End Sub
    
    Protected Overrides Sub OnRollbackTransaction()
        MemoryCache.RollbackTransaction()
    End Sub
    
    Private Function BuildEntityQuery(ByVal pQueryType As RootEntityQueryType, ByVal pEntityType As Type, ByVal ParamArray pQueryComponents As EntityQueryComponent()) As SQLiteCommand
        'Validate query components
        For Each lQueryComponent In pQueryComponents
            ' Each component is validated against the entity type before any SQL is built.
            lQueryComponent.Validate(pEntityType)
        Next
        ' The query covers the type and every type assignable to it.
        Return BuildEntityQuery(pQueryType, EntityModel.GetEntityDefinition(pEntityType).AssignableEntityTypes.Select(Function(pType) pType.Name).ToArray, pQueryComponents)
    End Function
    
    Private Function BuildEntityQuery(ByVal pQueryType As RootEntityQueryType, ByVal pEntityTypeNames As String(), ByVal ParamArray pQueryComponents As EntityQueryComponent()) As SQLiteCommand
        Dim lSql As String = String.Empty
        Dim lJoins As String = String.Empty
        Dim lTableConditions As String = String.Empty
        Dim lOrderByClause As String = String.Empty
        Dim lLimit As String = String.Empty
        Dim lOffset As String = String.Empty
        Dim lParameters As New Dictionary(Of String, Object)
        Dim lCommand As SQLiteCommand = Nothing
        Dim lQuotedEntityTypeNames As New List(Of String)
        Dim lEntityTypeNameList As String = String.Empty
        Dim lConditions As New List(Of EntityQueryCondition)
        Dim lConditionIndex As Integer = Integer.MinValue
        Dim lConditionAlias As String = String.Empty
        Dim lValueParameterName As String = String.Empty
        Dim lContainerParameterName As String = String.Empty
        Dim lOrderBys As New List(Of EntityPropertyQueryOrderBy)
        Dim lOrderByIndex As Integer = Integer.MinValue
        Dim lOrderByAlias As String = String.Empty
        Dim lOrderByContainerParameterName As String = String.Empty
        'Sort query components
        For Each lQueryComponent In pQueryComponents
            If TypeOf lQueryComponent Is EntityQuerySkip Then
                ' At most one skip and one limit component are allowed; a second one adds an
                ' existing key to lParameters and throws.
                lOffset = " OFFSET @Offset"
                lParameters.Add("Offset", lQueryComponent.CastAs(Of EntityQuerySkip).NumberOfEntities)
            End If
            If TypeOf lQueryComponent Is EntityQueryLimit Then
                lLimit = " LIMIT @Limit"
                lParameters.Add("Limit", lQueryComponent.CastAs(Of EntityQueryLimit).NumberOfEntities)
            End If
            If TypeOf lQueryComponent Is EntityQueryCondition Then lConditions.Add(CType(lQueryComponent, EntityQueryCondition))
            If TypeOf lQueryComponent Is EntityPropertyQueryOrderBy Then lOrderBys.Add(CType(lQueryComponent, EntityPropertyQueryOrderBy))
        Next
        'Build conditions
        lConditionIndex = 1
        ' Numbering starts at 1 and gives each condition its own alias and parameter names; the
        ' second condition uses [Condition2], @Condition2_Value and @Condition2_Property or
        ' @Condition2_Container.
        For Each lCondition In lConditions
            If TypeOf lCondition Is EntityPropertyQueryCondition Then
                With CType(lCondition, EntityPropertyQueryCondition)
                    lValueParameterName = "Condition" & lConditionIndex.ToString & "_Value"
                    lContainerParameterName = "Condition" & lConditionIndex.ToString & "_Property"
                    Select Case .PropertyName
                        ' Id is a column of the Entity table and is filtered in the WHERE clause.
                        ' Every other property is matched through an inner join on the Index
                        ' table, so entities without an index row for that property are never
                        ' returned.
                        Case "Id"
                            lTableConditions &= BuildEntityPropertyQuery(RootEntityQueryPropertyConditionType.TableAttribute, CType(lCondition, EntityPropertyQueryCondition), lParameters, lValueParameterName, String.Empty, String.Empty)
                        Case Else
                            lJoins &= BuildEntityPropertyQuery(RootEntityQueryPropertyConditionType.IndexedAttribute, CType(lCondition, EntityPropertyQueryCondition), lParameters, lValueParameterName, "Condition" & lConditionIndex.ToString, lContainerParameterName)
                            lParameters.Add(lContainerParameterName, .PropertyName)
                    End Select
                End With
            End If
            If TypeOf lCondition Is ChildEntityListQueryCondition Then
                With CType(lCondition, ChildEntityListQueryCondition)
                    lConditionAlias = "[Condition" & lConditionIndex.ToString & "]"
                    lValueParameterName = "Condition" & lConditionIndex.ToString & "_Value"
                    lContainerParameterName = "Condition" & lConditionIndex.ToString & "_Container"
                    lJoins = lJoins & " INNER JOIN [Index] AS " & lConditionAlias & " ON " & lConditionAlias & ".[EntityId]=[Entity].[Id] AND " & lConditionAlias & ".[Container]=@" & lContainerParameterName
                    lParameters.Add(lContainerParameterName, .ChildEntityListName)
                    Select Case .QueryOperator
                        ' Other operators add no value condition, so the join only requires at
                        ' least one index row for the list.
                        Case ChildEntityListQueryOperator.Contains
                            lJoins = lJoins & " AND " & lConditionAlias & ".[Value]=@" & lValueParameterName
                            lParameters.Add(lValueParameterName, ConvertToIndexValue(.Value))
                    End Select
                End With
            End If
            lConditionIndex += 1
        Next
        'Build sort order
        lOrderByIndex = 1
        For Each lOrderBy In lOrderBys
            ' Sort joins are inner joins as well, so an entity without an index row for the sort
            ' property drops out of the result. Sorting uses the index value as stored.
            lOrderByAlias = "[OrderBy" & lOrderByIndex.ToString & "]"
            lOrderByContainerParameterName = "OrderBy" & lOrderByIndex.ToString & "_Container"
            lJoins = lJoins & " INNER JOIN [Index] AS " & lOrderByAlias & " ON " & lOrderByAlias & ".[EntityId]=[Entity].[Id] AND " & lOrderByAlias & ".[Container]=@" & lOrderByContainerParameterName
            lParameters.Add(lOrderByContainerParameterName, lOrderBy.PropertyName)
            If lOrderByClause = String.Empty Then
                lOrderByClause = " ORDER BY "
            Else
                lOrderByClause &= ","
            End If
            lOrderByClause = lOrderByClause & lOrderByAlias & ".[Value]"
            Select Case lOrderBy.SortOrder
                Case EntityQuerySortOrder.Ascending
                    lOrderByClause &= " ASC"
                Case EntityQuerySortOrder.Descending
                    lOrderByClause &= " DESC"
            End Select
            lOrderByIndex += 1
        Next
        'Build list of entity types
        For Each lEntityTypeName In pEntityTypeNames
            ' Type names are written into the SQL as quoted literals, not as bound parameters.
            lQuotedEntityTypeNames.Add("'" & lEntityTypeName & "'")
        Next
        lEntityTypeNameList = "(" & String.Join(",", lQuotedEntityTypeNames) & ")"
        'Build SQL statement
        Select Case pQueryType
            Case RootEntityQueryType.Read
                lSql = "SELECT [Entity].[Id] AS [Id], [Entity].[Type] AS [Type], [Content].[Content] AS [Content] FROM [Entity] LEFT JOIN [Content] ON [Content].[EntityId]=[Entity].[Id]" & lJoins
            Case RootEntityQueryType.Count
                ' COUNT(DISTINCT) is used because joins on the Index table can yield several rows
                ' for one entity, for example one per matching child of an indexed list.
                lSql = "SELECT COUNT(DISTINCT [Entity].[Id]) AS [Count] FROM [Entity]" & lJoins
        End Select
        ' lTableConditions starts with AND, so it extends the type filter.
        lSql = lSql & " WHERE [Entity].[Type] IN " & lEntityTypeNameList & lTableConditions & lOrderByClause & lLimit & lOffset
        'Create command
        lCommand = GetCommand(lSql)
        With lCommand
            For Each lParameter In lParameters
                .Parameters.AddWithValue(lParameter.Key, lParameter.Value)
            Next
        End With
        Return lCommand
    End Function
    
    Private Function BuildEntityPropertyQuery(ByVal pType As RootEntityQueryPropertyConditionType, ByVal pQueryCondition As EntityPropertyQueryCondition, ByVal pQueryParameters As Dictionary(Of String, Object), ByVal pValueParameterName As String, ByVal pIndexTableAlias As String, ByVal pIndexedPropertyParameterName As String) As String
        Dim lIndex As Integer = 0
        Dim lColumn As String = String.Empty
        Dim lSql As New StringBuilder
        Select Case pType
            Case RootEntityQueryPropertyConditionType.IndexedAttribute
                ' For indexed properties, the value condition built below becomes part of this
                ' join's ON clause.
                lSql.Append(" INNER JOIN [Index] AS [" & pIndexTableAlias & "] ON [" & pIndexTableAlias & "].[EntityId]=[Entity].[Id] AND [" & pIndexTableAlias & "].[Container]=@" & pIndexedPropertyParameterName)
                lColumn = "[" & pIndexTableAlias & "].[Value]"
            Case RootEntityQueryPropertyConditionType.TableAttribute
                ' Reached only for Id, the one property stored as a column.
                lColumn = "[Entity].[" & pQueryCondition.PropertyName & "]"
        End Select
        Select Case pQueryCondition.QueryOperator
            Case EntityPropertyQueryOperator.Equals
                lSql.Append(" AND " & lColumn & "=@" & pValueParameterName)
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.EqualsCaseInsensitive
                lSql.Append(" AND lower(" & lColumn & ")=lower(@" & pValueParameterName & ")")
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.GreaterThan
                ' The range operators compare the stored value against the bound value cast to
                ' decimal.
                lSql.Append(" AND " & lColumn & ">CAST(@" & pValueParameterName & " AS decimal)")
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.GreaterThanOrEquals
                lSql.Append(" AND " & lColumn & ">=CAST(@" & pValueParameterName & " AS decimal)")
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.LessThan
                lSql.Append(" AND " & lColumn & "<CAST(@" & pValueParameterName & " AS decimal)")
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.LessThanOrEquals
                lSql.Append(" AND " & lColumn & "<=CAST(@" & pValueParameterName & " AS decimal)")
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.MatchRegularExpressionPattern
                lSql.Append(" AND " & lColumn & " REGEXP @" & pValueParameterName)
                pQueryParameters.Add(pValueParameterName, ConvertToIndexValue(pQueryCondition.Value))
            Case EntityPropertyQueryOperator.MemberOf
                lSql.Append(" AND " & lColumn & " IN (")
                ' One parameter per element; three values bind @Condition1_Value_0 to
                ' @Condition1_Value_2.
                lIndex = 0
                For Each lValue In CType(pQueryCondition.Value, IEnumerable)
                    If lIndex > 0 Then lSql.Append(",")
                    lSql.Append("@" & pValueParameterName & "_" & lIndex.ToString)
                    pQueryParameters.Add(pValueParameterName & "_" & lIndex.ToString, ConvertToIndexValue(lValue))
                    lIndex += 1
                Next
                lSql.Append(")")
        End Select
        Return lSql.ToString
    End Function
    
    Private Function GetDirectQueryCommand(ByVal pSqlQuery As String, ByVal ParamArray pParameterValues As Object()) As SQLiteCommand
        Dim lCommand As SQLiteCommand = Nothing
        lCommand = GetCommand(pSqlQuery)
        ' Values are bound by position as @Parameter1, @Parameter2 and so on, counting from 1; two
        ' values bind @Parameter1 and @Parameter2. Each value goes through ConvertToIndexValue, so
        ' a root entity binds the same value as its Id.
        For lIndex = 0 To pParameterValues.Count - 1
            lCommand.Parameters.AddWithValue("Parameter" & (lIndex + 1).ToString, ConvertToIndexValue(pParameterValues(lIndex)))
        Next
        Return lCommand
    End Function
    
    ''' <summary>Represents an operation to be executed as part of a batch.</summary>
    Friend MustInherit Class RepositoryOperation
        
        Friend ReadOnly Property Entity As RootEntity = Nothing
        
        ''' <summary>Creates a new repository operation and specifies the root entity that is affected by the operation.</summary>
        ''' <param name="pEntity">The entity that is affected by the operation.</param>
        Friend Sub New(ByVal pEntity As RootEntity)
            Me.Entity = pEntity
        End Sub
    End Class
    
    ''' <summary>Represents a 'persists the specified entity' repository operation.</summary>
    Friend Class PersistRepositoryOperation
        Inherits RepositoryOperation
        
        ''' <summary>Creates a 'persists the specified entity' repository operation.</summary>
        ''' <param name="pEntity">The entity to be persisted.</param>
        Friend Sub New(ByVal pEntity As RootEntity)
            MyBase.New(pEntity)
        End Sub
        
    End Class
    
    ''' <summary>Represents a 'deletes the specified entity' repository operation.</summary>
    Friend Class DeleteRepositoryOperation
        Inherits RepositoryOperation
        
        ''' <summary>Creates a 'deletes the specified entity' repository operation.</summary>
        ''' <param name="pEntity">The entity to be deleted.</param>
        Friend Sub New(ByVal pEntity As RootEntity)
            MyBase.New(pEntity)
        End Sub
        
    End Class
    
    ''' <summary>Represents a 'patches the specified entity' repository operation.</summary>
    Friend Class PatchRepositoryOperation
        Inherits RepositoryOperation
        
        Friend ReadOnly Property PatchInstructions As EntityPropertyPatchInstruction() = Nothing
        
        ''' <summary>Creates a 'patches the specified entity' repository operation.</summary>
        ''' <param name="pEntity">The entity to be patched.</param>
        ''' <param name="pPatchInstructions">One or more patch instructions.</param>
        Friend Sub New(ByVal pEntity As RootEntity, ByVal ParamArray pPatchInstructions As EntityPropertyPatchInstruction())
            MyBase.New(pEntity)
            Me.PatchInstructions = pPatchInstructions
        End Sub
        
    End Class
    
    ''' <summary>Represents information about an entity that are required when the entity is to be persisted.</summary>
    Private Class RootEntityPersistenceInformation
        
        ''' <summary>The entity that shall be persisted.</summary>
        Friend ReadOnly Property Entity As RootEntity = Nothing
        ''' <summary>The way the entity shall be persisted.</summary>
        Friend ReadOnly Property Type As RootEntityPersistenceType = RootEntityPersistenceType.Normal
        ''' <summary>References of the entity that shall be persisted.</summary>
        Friend ReadOnly Property References As IEnumerable(Of EntityReference) = Nothing
        ''' <summary>Root entities that are referenced by the entity that shall be persisted and that are required to exist already in the repository.</summary>
        Friend ReadOnly Property RequiredReferences As New EntityList(Of RootEntity)
        
        Private Sub New(ByVal pEntity As RootEntity, ByVal pType As RootEntityPersistenceType, ByVal pReferences As IEnumerable(Of EntityReference))
            Me.Entity = pEntity
            Me.Type = pType
            Me.References = pReferences
        End Sub
        
        ''' <summary>
        ''' Invokes the first non-public instance method named OnBeforePersist, without arguments,
        ''' before any references are collected.
        ''' </summary>
        Friend Shared Function Build(ByVal pEntity As RootEntity, ByVal pType As RootEntityPersistenceType) As RootEntityPersistenceInformation
            Dim lInformation As RootEntityPersistenceInformation = Nothing
            'Invoke, if defined, a protected, parameterless subroutine 'OnBeforePersist' to allow the root entity to perform certain actions before persisting
            For Each lMethod In pEntity.GetType.GetMethods(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                If lMethod.Name <> "OnBeforePersist" Then Continue For
                lMethod.Invoke(pEntity, Nothing)
                Exit For
            Next
            lInformation = New RootEntityPersistenceInformation(pEntity, pType, pEntity.GetReferences)
            For Each lReference In lInformation.References
                'Required references are references other than cascaded removal references that reference a root entity
                If lReference.CascadedRemoval = True OrElse lReference.ReferenceType <> EntityReferenceType.Root OrElse lInformation.RequiredReferences.Contains(CType(lReference.ReferencedEntity, RootEntity)) = True Then Continue For
                ' Each referenced root entity is listed once. References with cascaded removal are
                ' not required, because a missing target is removed from its list instead.
                lInformation.RequiredReferences.Add(CType(lReference.ReferencedEntity, RootEntity))
            Next
            Return lInformation
        End Function
        
    End Class
    
    ''' <summary>Represents different ways a root entity can be persisted.</summary>
    Private Enum RootEntityPersistenceType As Byte
        ''' <summary>The root entity shall be inserted or updated.</summary>
        Normal
        ''' <summary>The root entity shall be patched.</summary>
        Patch
    End Enum
    
    ''' <summary>Represents a result table of a direct database interaction.</summary>
    Friend Class DirectQueryResultTable
        
        ''' <summary>The rows of the result table.</summary>
        Friend ReadOnly Property Rows As List(Of DirectQueryResultTableRow) = New List(Of DirectQueryResultTableRow)
        
    End Class

    ''' <summary>Represents a result row in the result table of a direct database interaction.</summary>
    Friend Class DirectQueryResultTableRow
        
        ''' <summary>The values of each original database column, mapped to the original database column name.</summary>
        Friend ReadOnly Property ValuesByColumnName As New Dictionary(Of String, Object)
        
        ''' <summary>Gets a value from the result values by the original database column name.</summary>
        ''' <typeparam name="T">The type of the value to return.</typeparam>
        ''' <param name="pColumnName">The original database column name of the value to return.</param>
        Friend Function GetValue(Of T)(ByVal pColumnName As String) As T
            ' Throws for an unknown column name; NULL columns arrive as DBNull, which
            ' Convert.ChangeType cannot convert to most types.
            Return CType(Convert.ChangeType(ValuesByColumnName(pColumnName), GetType(T)), T)
        End Function
        
    End Class
    
    ''' <summary>
    ''' Maps a set of remote workspace entities onto this repository. It finds the local workspace,
    ''' deploys reports and tasks over local matches or as new entities, and then remaps or deploys
    ''' what they reference. Collected errors stop the deployment; warnings do not.
    ''' </summary>
    Private Class DeploymentContext
        
        ''' <summary>The name of the deployment.</summary>
        Private ReadOnly Property Name As String = String.Empty
        ''' <summary>The description of the deployment.</summary>
        Private ReadOnly Property Description As String = String.Empty
        ''' <summary>Represents the parent repository.</summary>
        Private ReadOnly Property Repository As Repository = Nothing
        ''' <summary>The local workspace that matches the remote workspaces that are about to be deployed.</summary>
        Friend ReadOnly Property LocalWorkspace As Workspace = Nothing
        ''' <summary>The remote workspace entities that are to be deployed.</summary>
        Private ReadOnly Property DeployedRemoteEntities As New EntityList(Of WorkspaceEntity)
        ''' <summary>The remote root entities that are required by the workspace entities that are to be deployed.</summary>
        Private ReadOnly Property DeployedRequiredRemoteEntities As New EntityList(Of RootEntity)
        ''' <summary>The local root entities that shall be persisted as result of the deployment.</summary>
        Private ReadOnly Property EntitiesToPersist As New EntityList(Of RootEntity)
        ''' <summary>Maps local entities to their remote entity counterparts.</summary>
        Private ReadOnly Property LocalEntitiesByRemoteEntityId As New Dictionary(Of Guid, RootEntity)
        ''' <summary>Stores which required remote entities have already been handled during the processing of the remote references.</summary>
        Private ReadOnly Property HandledMissingRequiredRemoteEntities As New EntityList(Of RootEntity)
        ''' <summary>Represents a collection of error notifications.</summary>
        Private ReadOnly Property ErrorNotifications As New NotificationCollection
        ''' <summary>Represents a collection of warning notifications.</summary>
        Private ReadOnly Property WarningNotifications As New NotificationCollection
        
        Friend Sub New(ByVal pName As String, ByVal pDescription As String, ByVal pRepository As Repository, ByVal pDeployedEntities As WorkspaceEntity())
            Dim lDeployedSortedEntities As New List(Of WorkspaceEntity)
            'Store parameters
            Me.Name = pName
            Me.Description = pDescription
            Me.Repository = pRepository
            Me.DeployedRemoteEntities.AddRange(pDeployedEntities.Where(Function(pEntity) TypeOf pEntity Is Report OrElse TypeOf pEntity Is Task))
            'Assure that all deployed remote entities belong to the same workspace
            For lIndex = 1 To pDeployedEntities.Count - 1
                If pDeployedEntities(lIndex).Workspace.Id <> pDeployedEntities(lIndex - 1).Workspace.Id Then Throw New Exception("All deployed entities must belong to the same workspace.")
            Next
            'Find the local workspace that matches the remote workspace and cancel the deployment if this fails
            Me.LocalWorkspace = FindLocalWorkspace(pDeployedEntities.First.Workspace)
            If Me.LocalWorkspace Is Nothing Then
                AddWorkspaceCouldNotBeFoundNotification(pDeployedEntities.First.Workspace)
                Exit Sub
            End If
            ' Mapping the remote workspace Id lets references to it be replaced by the local
            ' workspace.
            Me.LocalEntitiesByRemoteEntityId(pDeployedEntities.First.Workspace.Id) = LocalWorkspace
            'Put remote entities in the order in which they shall be deployed: first reports, then tasks
            For Each lDeployedEntity In pDeployedEntities
                ' Reports are processed first so that tasks referencing them find the mapping in
                ' LocalEntitiesByRemoteEntityId. Inserting at position 0 reverses the order of the
                ' reports among themselves. Deployed entities that are neither reports nor tasks
                ' are not processed.
                If TypeOf lDeployedEntity Is Report Then lDeployedSortedEntities.Insert(0, lDeployedEntity)
                If TypeOf lDeployedEntity Is Task Then lDeployedSortedEntities.Add(lDeployedEntity)
            Next
            'Process all remote entities that have been deployed
            For Each lDeployedEntity In lDeployedSortedEntities
                ProcessDeployedEntity(lDeployedEntity)
            Next
        End Sub
        
        Friend ReadOnly Property HasErrors As Boolean
            Get
                If Me.ErrorNotifications.Count = 0 Then Return False
                Return True
            End Get
        End Property
        
        ''' <summary>
        ''' With errors, only the remote captions are listed. Without errors, each remote entity is
        ''' listed together with its local counterpart.
        ''' </summary>
        Friend Function CreateResult() As DeploymentResult
            Dim lResult As New DeploymentResult
            'Create result notification about deployment itself
            lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.Name.Message@]", New LocalizableString() {Name}), String.Empty, String.Empty))
            lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.Description.Message@]", New LocalizableString() {Description}), String.Empty, String.Empty))
            'Create result notifications about deployed entities
            If Me.HasErrors = True Then
                'Standard result notifications if deployment was unsuccessful
                lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedEntities.Message@]", New LocalizableString() {}), String.Empty, String.Empty))
                For Each lRemoteEntity In Me.DeployedRemoteEntities
                    lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedEntity.Message@]", New LocalizableString() {lRemoteEntity.GetCaption}), String.Empty, String.Empty))
                Next
            Else
                'Extended result notifications if deployment was successful
                lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedEntities.Message@]", New LocalizableString() {}), String.Empty, String.Empty))
                For Each lRemoteEntity In Me.DeployedRemoteEntities
                    lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedEntityWithMapping.Message@]", New LocalizableString() {lRemoteEntity.GetCaption, Me.LocalEntitiesByRemoteEntityId(lRemoteEntity.Id).GetCaption}), String.Empty, String.Empty))
                Next
                If Me.DeployedRequiredRemoteEntities.Count > 0 Then
                    lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedRequiredEntities.Message@]", New LocalizableString() {}), String.Empty, String.Empty))
                    For Each lRemoteEntity In Me.DeployedRequiredRemoteEntities
                        lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Introduction.DeployedEntityWithMapping.Message@]", New LocalizableString() {lRemoteEntity.GetCaption, Me.LocalEntitiesByRemoteEntityId(lRemoteEntity.Id).GetCaption}), String.Empty, String.Empty))
                    Next
                End If
            End If
            'Create warning notifications
            If WarningNotifications.Count > 0 Then
                lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Warnings.Message@]", New LocalizableString() {}), String.Empty, String.Empty))
                lResult.Notifications.AddRange(Me.WarningNotifications)
            End If
            'Create error notifications
            If ErrorNotifications.Count > 0 Then
                lResult.Notifications.Add(New Notification(Notification.NotificationType.Information, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.Message@]", New LocalizableString() {}), String.Empty, String.Empty))
                lResult.Notifications.AddRange(Me.ErrorNotifications)
            End If
            Return lResult
        End Function
        
        Private Sub ProcessDeployedEntity(ByVal pDeployedEntity As WorkspaceEntity)
            Dim lDeployedTask As Task = Nothing
            Dim lDeployedReport As Report = Nothing
            Dim lDeployedSimilarEntity As WorkspaceEntity = Nothing
            Dim lOldExecutionPlans As EntityList(Of ExecutionPlan) = Nothing
            Dim lOldLastExecutionDateTimeUtc As NeutralDateTime = DateTime.MaxValue
            If TypeOf pDeployedEntity Is Task Then
                lDeployedTask = FindLocalTask(pDeployedEntity.CastAs(Of Task))
                If lDeployedTask Is Nothing Then
                    'Deploy new task with all its execution plans removed
                    With pDeployedEntity.CastAs(Of Task)
                        ' A new task starts with no execution plans and with
                        ' LastExecutionDateTimeUtc set to DateTime.MaxValue.
                        .ExecutionPlans.Clear()
                        .LastExecutionDateTimeUtc = DateTime.MaxValue
                    End With
                    Me.EntitiesToPersist.Add(pDeployedEntity)
                    Me.LocalEntitiesByRemoteEntityId(pDeployedEntity.Id) = pDeployedEntity
                    lDeployedSimilarEntity = pDeployedEntity
                Else
                    'Deploy task with all already existing execution plans on the execution plan list and on the "last executed" timestamp
                    lOldExecutionPlans = New EntityList(Of ExecutionPlan)
                    ' The local plans and timestamp are saved before CopyFrom and restored after
                    ' it, so a deployment never changes the schedule of an existing task.
                    lOldExecutionPlans.AddRange(lDeployedTask.ExecutionPlans)
                    lOldLastExecutionDateTimeUtc = lDeployedTask.LastExecutionDateTimeUtc
                    lDeployedTask.CopyFrom(pDeployedEntity)
                    lDeployedTask.ExecutionPlans.Clear()
                    lDeployedTask.ExecutionPlans.AddRange(lOldExecutionPlans)
                    lDeployedTask.LastExecutionDateTimeUtc = lOldLastExecutionDateTimeUtc
                    Me.EntitiesToPersist.Add(lDeployedTask)
                    Me.LocalEntitiesByRemoteEntityId(pDeployedEntity.Id) = lDeployedTask
                    lDeployedSimilarEntity = lDeployedTask
                End If
            End If
            If TypeOf pDeployedEntity Is Report Then
                lDeployedReport = FindLocalReport(pDeployedEntity.CastAs(Of Report))
                If lDeployedReport Is Nothing Then
                    'Deploy completely new report
                    Me.EntitiesToPersist.Add(pDeployedEntity)
                    Me.LocalEntitiesByRemoteEntityId(pDeployedEntity.Id) = pDeployedEntity
                    lDeployedSimilarEntity = pDeployedEntity
                Else
                    'Deploy report over existing report
                    lDeployedReport.CopyFrom(pDeployedEntity)
                    ' The existing report keeps its local Id; the remote Id is mapped to it.
                    Me.EntitiesToPersist.Add(lDeployedReport)
                    Me.LocalEntitiesByRemoteEntityId(pDeployedEntity.Id) = lDeployedReport
                    lDeployedSimilarEntity = lDeployedReport
                End If
            End If
            'Process references
            ProcessReferences(lDeployedSimilarEntity)
        End Sub
        
        Private Sub ProcessReferences(ByVal pEntity As RootEntity)
            Dim lDeployedGlobalStyle As GlobalStyle = Nothing
            Dim lDeployedGlobalVariable As GlobalVariable = Nothing
            Dim lDeployedGlobalPageSize As GlobalPageSize = Nothing
            Dim lDeployedEMailServer As EMailServer = Nothing
            Dim lDeployedReport As Report = Nothing
            Dim lDeployedTask As Task = Nothing
            Dim lDeployedUser As User = Nothing
            Dim lDeployedUserGroup As UserGroup = Nothing
            Dim lDeployedDatasource As Datasource = Nothing
            Dim lDeployedValueTable As ValueTable = Nothing
            Dim lDeployedUserDirectory As UserDirectory = Nothing
            For Each lReference In pEntity.GetReferences(EntityReferenceType.Root)
                ' Checked first so that an entity already deployed or mapped in this deployment is
                ' reused rather than processed again.
                If Me.LocalEntitiesByRemoteEntityId.ContainsKey(lReference.ReferencedEntity.Id) Then
                    'Re-map reference if it references an already deployed remote entity
                    lReference.ReplaceReferencedEntity(Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id))
                ElseIf TypeOf lReference.ReferencedEntity Is GlobalStyle Then
                    'If reference references a global style, deploy the referenced global style or re-map the reference
                    lDeployedGlobalStyle = FindLocalGlobalStyle(lReference.ReferencedEntity.CastAs(Of GlobalStyle))
                    ' Global styles are always deployed: a new one is inserted as it is, and an
                    ' existing match is overwritten with the remote content.
                    If lDeployedGlobalStyle Is Nothing Then
                        'If the matching global style could not be found, deploy the global style without mapping entity
                        Me.EntitiesToPersist.Insert(0, lReference.ReferencedEntity.CastAs(Of GlobalStyle))
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lReference.ReferencedEntity.CastAs(Of GlobalStyle)
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Process references
                        ProcessReferences(CType(lReference.ReferencedEntity, RootEntity))
                    Else
                        'If the matching global style could be found, overwrite it with the remote global style, re-map the reference and process the references of the local global style
                        lDeployedGlobalStyle.CopyFrom(lReference.ReferencedEntity)
                        ' Dependencies are inserted at the front so they are persisted before the
                        ' entities that reference them, which the required-reference check in
                        ' PersistInternally demands. The recursive call then puts their own
                        ' dependencies in front again. For example, a report R referencing style
                        ' S, which references variable V, ends up in the order V, S, R.
                        Me.EntitiesToPersist.Insert(0, lDeployedGlobalStyle)
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedGlobalStyle
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Re-map reference
                        lReference.ReplaceReferencedEntity(lDeployedGlobalStyle)
                        'Process references
                        ProcessReferences(lDeployedGlobalStyle)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is GlobalPageSize Then
                    'If reference references a global page size, map, if there is a matching local global page size, this one, otherwise if the remote entity is mapped, put this mapping to the mapped entity, or check if the missing global page size has already been handled, if not, create error notification about missing entity
                    lDeployedGlobalPageSize = FindLocalGlobalPageSize(lReference.ReferencedEntity.CastAs(Of GlobalPageSize))
                    ' Global page sizes, datasources, reports and tasks are never deployed as
                    ' dependencies. A local match is required, and a missing one is reported as an
                    ' error.
                    If lDeployedGlobalPageSize Is Nothing Then
                        'If the global page size could not be found and the remote entity is already mapped, put this mapping to the mapped entity
                        If Me.LocalEntitiesByRemoteEntityId.ContainsKey(lReference.ReferencedEntity.Id) = True Then
                            lReference.ReplaceReferencedEntity(Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id))
                        ElseIf Me.HandledMissingRequiredRemoteEntities.Contains(CType(lReference.ReferencedEntity, RootEntity)) = False Then
                            'If the global page size could not be found and the remote entity is not that already mapped, and the missing global page size has not been handled yet, create an error notification about missing global page size
                            AddGlobalPageSizeCouldNotBeFoundNotification(lReference.ReferencedEntity.CastAs(Of GlobalPageSize))
                            Me.HandledMissingRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        End If
                    Else
                        'If the global page size could be found, do not deploy the global page size but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedGlobalPageSize
                        lReference.ReplaceReferencedEntity(lDeployedGlobalPageSize)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is GlobalVariable Then
                    'If reference references a global variable, map, if there is a matching local global variable, this one, otherwise deploy, and re-map the reference
                    lDeployedGlobalVariable = FindLocalGlobalVariable(lReference.ReferencedEntity.CastAs(Of GlobalVariable))
                    ' Global variables, e-mail servers, value tables and user directories are
                    ' deployed only when missing; an existing match is used unchanged.
                    If lDeployedGlobalVariable Is Nothing Then
                        'If the global variable could not be found, deploy the global variable without mapping entity
                        Me.EntitiesToPersist.Insert(0, lReference.ReferencedEntity.CastAs(Of GlobalVariable))
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lReference.ReferencedEntity.CastAs(Of GlobalVariable)
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Process references
                        ProcessReferences(CType(lReference.ReferencedEntity, RootEntity))
                    Else
                        'If the global variable could be found, re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedGlobalVariable
                        lReference.ReplaceReferencedEntity(lDeployedGlobalVariable)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is EMailServer Then
                    'If reference references a e-mail server, map, if there is a matching local e-mail server, this one, otherwise deploy, and re-map the reference
                    lDeployedEMailServer = FindLocalEMailServer(lReference.ReferencedEntity.CastAs(Of EMailServer))
                    If lDeployedEMailServer Is Nothing Then
                        'If the e-mail server could not be found, deploy the e-mail server without mapping entity
                        Me.EntitiesToPersist.Insert(0, lReference.ReferencedEntity.CastAs(Of EMailServer))
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = CType(lReference.ReferencedEntity, RootEntity)
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Process references
                        ProcessReferences(CType(lReference.ReferencedEntity, RootEntity))
                    Else
                        'If the e-mail server could be found, re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedEMailServer
                        lReference.ReplaceReferencedEntity(lDeployedEMailServer)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is Datasource Then
                    'If reference references a datasource, map, if there is a matching local datasource, this one, otherwise create, if not done yet, an error notification about the missing datasource
                    lDeployedDatasource = FindLocalDatasource(lReference.ReferencedEntity.CastAs(Of Datasource))
                    If lDeployedDatasource Is Nothing Then
                        'If the datasource could not be found, mark the datasource as missing
                        If Me.HandledMissingRequiredRemoteEntities.Contains(CType(lReference.ReferencedEntity, RootEntity)) = False Then
                            ' HandledMissingRequiredRemoteEntities keeps one error per missing
                            ' entity, however often it is referenced.
                            AddDatasourceCouldNotBeFoundNotification(lReference.ReferencedEntity.CastAs(Of Datasource))
                            Me.HandledMissingRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        End If
                    Else
                        'If the datasource could be found, do not deploy the datasource but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedDatasource
                        lReference.ReplaceReferencedEntity(lDeployedDatasource)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is Report Then
                    'If reference references a report, map, if there is a matching local report, this one, otherwise create, if not done yet, an error notification about the missing report
                    lDeployedReport = FindLocalReport(lReference.ReferencedEntity.CastAs(Of Report))
                    If lDeployedReport Is Nothing Then
                        'If the report could not be found and the remote entity is already mapped, put this mapping to the mapped entity
                        If Me.LocalEntitiesByRemoteEntityId.ContainsKey(lReference.ReferencedEntity.Id) = True Then
                            lReference.ReplaceReferencedEntity(Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id))
                        ElseIf Me.HandledMissingRequiredRemoteEntities.Contains(CType(lReference.ReferencedEntity, RootEntity)) = False Then
                            'If the report could not be found and the remote entity is not that already mapped, and the missing report has not been handled yet, create an error notification about missing report
                            AddReportCouldNotBeFoundNotification(lReference.ReferencedEntity.CastAs(Of Report))
                            Me.HandledMissingRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        End If
                    Else
                        'If the report could be found, do not deploy the report but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedReport
                        lReference.ReplaceReferencedEntity(lDeployedReport)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is Task Then
                    'If reference references a task, map, if there is a matching local task, this one, otherwise create, if not done yet, an error notification about the missing task
                    lDeployedTask = FindLocalTask(lReference.ReferencedEntity.CastAs(Of Task))
                    If lDeployedTask Is Nothing Then
                        'If the task could not be found and the remote entity is already mapped, put this mapping to the mapped entity
                        If Me.LocalEntitiesByRemoteEntityId.ContainsKey(lReference.ReferencedEntity.Id) = True Then
                            lReference.ReplaceReferencedEntity(Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id))
                        ElseIf Me.HandledMissingRequiredRemoteEntities.Contains(CType(lReference.ReferencedEntity, RootEntity)) = False Then
                            'If the task could not be found and the remote entity is not that already mapped, and the missing task has not been handled yet, create an error notification about missing task
                            AddTaskCouldNotBeFoundNotification(lReference.ReferencedEntity.CastAs(Of Task))
                            Me.HandledMissingRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        End If
                    Else
                        'If the task could be found, do not deploy the task but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedTask
                        lReference.ReplaceReferencedEntity(lDeployedTask)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is User Then
                    'If reference references a user, map, if there is a matching local user, this one, otherwise unlink and remove reference
                    lDeployedUser = FindLocalUser(lReference.ReferencedEntity.CastAs(Of User))
                    ' A missing user or user group only raises a warning: the reference is removed
                    ' and the deployment continues.
                    If lDeployedUser Is Nothing Then
                        'If the user could not be found, unlink and remove reference
                        lReference.RemoveReferencedEntity()
                        AddUserCouldNotBeFoundNotification(lReference)
                    Else
                        'If the user could be found, do not deploy the user but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedUser
                        lReference.ReplaceReferencedEntity(lDeployedUser)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is UserGroup Then
                    'If reference references a usergroup, map, if there is a matching local usergroup, this one, otherwise unlink and remove reference
                    lDeployedUserGroup = FindLocalUserGroup(lReference.ReferencedEntity.CastAs(Of UserGroup))
                    If lDeployedUserGroup Is Nothing Then
                        'If the usergroup could not be found, unlink and remove reference
                        lReference.RemoveReferencedEntity()
                        AddUserGroupCouldNotBeFoundNotification(lReference)
                    Else
                        'If the usergroup could be found, do not deploy the usergroup but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedUserGroup
                        lReference.ReplaceReferencedEntity(lDeployedUserGroup)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is ValueTable Then
                    'If reference references a valuetable, map, if there is a matching local valuetable, this one, otherwise deploy, and re-map the reference
                    lDeployedValueTable = FindLocalValueTable(lReference.ReferencedEntity.CastAs(Of ValueTable))
                    If lDeployedValueTable Is Nothing Then
                        'If the valuetable could not be found, deploy the valuetable without mapping entity
                        Me.EntitiesToPersist.Insert(0, lReference.ReferencedEntity.CastAs(Of ValueTable))
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lReference.ReferencedEntity.CastAs(Of ValueTable)
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Process references
                        ProcessReferences(CType(lReference.ReferencedEntity, RootEntity))
                    Else
                        'If the valuetable could be found, do not deploy the valuetable but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedValueTable
                        lReference.ReplaceReferencedEntity(lDeployedValueTable)
                    End If
                ElseIf TypeOf lReference.ReferencedEntity Is UserDirectory Then
                    'If reference references a user directory, map, if there is a matching local user directory, this one, otherwise deploy, and re-map the reference
                    lDeployedUserDirectory = FindLocalUserDirectory(lReference.ReferencedEntity.CastAs(Of UserDirectory))
                    If lDeployedUserDirectory Is Nothing Then
                        'If the user directory could not be found, deploy the user directory without mapping entity
                        Me.EntitiesToPersist.Insert(0, lReference.ReferencedEntity.CastAs(Of UserDirectory))
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lReference.ReferencedEntity.CastAs(Of UserDirectory)
                        'Keep track of remote entity requirement
                        Me.DeployedRequiredRemoteEntities.Add(CType(lReference.ReferencedEntity, RootEntity))
                        'Process references
                        ProcessReferences(CType(lReference.ReferencedEntity, RootEntity))
                    Else
                        'If the user directory could be found, do not deploy the user directory but re-map the reference
                        Me.LocalEntitiesByRemoteEntityId(lReference.ReferencedEntity.Id) = lDeployedUserDirectory
                        lReference.ReplaceReferencedEntity(lDeployedUserDirectory)
                    End If
                Else
                    ' Any other referenced root entity type aborts the deployment with an
                    ' exception.
                    Throw New Exception("There is no deployment rule for referenced entity type '" & lReference.ReferencedEntityType.Name & "'.")
                End If
            Next
        End Sub
        
        ''' <summary>
        ''' Each finder tries the Id first and then the name. A name query goes through the Index
        ''' table, so it matches only when that property is indexed; with several matches, the first
        ''' row returned is taken.
        ''' </summary>
        Private Function FindLocalGlobalStyle(ByVal pRemoteGlobalStyle As GlobalStyle) As GlobalStyle
            Dim lLocalGlobalStyle As GlobalStyle = Nothing
            'Search global style by ID
            lLocalGlobalStyle = Me.Repository.QueryEntity(Of GlobalStyle)(pRemoteGlobalStyle.Id)
            'Search global style by name
            If lLocalGlobalStyle Is Nothing Then lLocalGlobalStyle = Me.Repository.QueryEntities(Of GlobalStyle)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteGlobalStyle.Name)).FirstOrDefault
            Return lLocalGlobalStyle
        End Function
        
        Private Function FindLocalGlobalVariable(ByVal pRemoteGlobalVariable As GlobalVariable) As GlobalVariable
            Dim lLocalGlobalVariable As GlobalVariable = Nothing
            'Search global variable by ID
            lLocalGlobalVariable = Me.Repository.QueryEntity(Of GlobalVariable)(pRemoteGlobalVariable.Id)
            'Search global variable by name
            If lLocalGlobalVariable Is Nothing Then lLocalGlobalVariable = Me.Repository.QueryEntities(Of GlobalVariable)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteGlobalVariable.Name)).FirstOrDefault
            Return lLocalGlobalVariable
        End Function
        
        Private Function FindLocalGlobalPageSize(ByVal pRemoteGlobalPageSize As GlobalPageSize) As GlobalPageSize
            Dim lLocalGlobalPageSize As GlobalPageSize = Nothing
            'Search global page size by ID
            lLocalGlobalPageSize = Me.Repository.QueryEntity(Of GlobalPageSize)(pRemoteGlobalPageSize.Id)
            'Search global page size by name
            If lLocalGlobalPageSize Is Nothing Then lLocalGlobalPageSize = Me.Repository.QueryEntities(Of GlobalPageSize)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteGlobalPageSize.Name)).FirstOrDefault
            Return lLocalGlobalPageSize
        End Function
        
        Private Function FindLocalEMailServer(ByVal pRemoteEMailServer As EMailServer) As EMailServer
            Dim lLocalEMailServer As EMailServer = Nothing
            'Search e-mail server by ID
            lLocalEMailServer = Me.Repository.QueryEntity(Of EMailServer)(pRemoteEMailServer.Id)
            'Search e-mail server by name
            If lLocalEMailServer Is Nothing Then lLocalEMailServer = Me.Repository.QueryEntities(Of EMailServer)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteEMailServer.Name)).FirstOrDefault
            Return lLocalEMailServer
        End Function
        
        Private Function FindLocalUser(ByVal pRemoteUser As User) As User
            Dim lLocalUser As User = Nothing
            'Search user by ID
            lLocalUser = Me.Repository.QueryEntity(Of User)(pRemoteUser.Id)
            If lLocalUser IsNot Nothing Then Return lLocalUser
            'Search user by name
            lLocalUser = Me.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteUser.Name)).FirstOrDefault
            If lLocalUser IsNot Nothing Then Return lLocalUser
            'Search user by match code, if a match code is present
            If pRemoteUser.MatchCode <> String.Empty Then
                ' An empty match code is skipped so it cannot match users that have none.
                lLocalUser = Me.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("MatchCode", EntityPropertyQueryOperator.Equals, pRemoteUser.MatchCode)).FirstOrDefault
            End If
            If lLocalUser IsNot Nothing Then Return lLocalUser
            'Search user by Windows account name
            If pRemoteUser.HasWindowsAccount = True Then
                ' Only a user that has a Windows account with the same account name matches. This
                ' is the last attempt, so its result is returned either way.
                lLocalUser = Me.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("HasWindowsAccount", EntityPropertyQueryOperator.Equals, True), New EntityPropertyQueryCondition("WindowsAccountName", EntityPropertyQueryOperator.Equals, pRemoteUser.WindowsAccountName)).FirstOrDefault
                Return lLocalUser
            End If
            'No matching local user has been found
            Return lLocalUser
        End Function
        
        Private Function FindLocalUserGroup(ByVal pRemoteUserGroup As UserGroup) As UserGroup
            Dim lLocalUserGroup As UserGroup = Nothing
            'Search user group by ID
            lLocalUserGroup = Me.Repository.QueryEntity(Of UserGroup)(pRemoteUserGroup.Id)
            'Search user group by name
            If lLocalUserGroup Is Nothing Then lLocalUserGroup = Me.Repository.QueryEntities(Of UserGroup)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteUserGroup.Name)).FirstOrDefault
            Return lLocalUserGroup
        End Function
        
        Private Function FindLocalWorkspace(ByVal pRemoteWorkspace As Workspace) As Workspace
            Dim lLocalWorkspace As Workspace = Nothing
            'Search workspace by ID
            lLocalWorkspace = Me.Repository.QueryEntity(Of Workspace)(pRemoteWorkspace.Id)
            'Search workspace by name
            If lLocalWorkspace Is Nothing Then lLocalWorkspace = Me.Repository.QueryEntities(Of Workspace)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteWorkspace.Name)).FirstOrDefault
            Return lLocalWorkspace
        End Function
        
        ''' <summary>
        ''' Datasources, tasks and reports are searched only within the local workspace, so entities
        ''' of other workspaces never match.
        ''' </summary>
        Private Function FindLocalDatasource(ByVal pRemoteDatasource As Datasource) As Datasource
            Dim lLocalDatasource As Datasource = Nothing
            'Search datasource by ID
            lLocalDatasource = Me.LocalWorkspace.GetDatasources(New EntityQueryCondition() {New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pRemoteDatasource.Id)}).FirstOrDefault
            'Search datasource by name
            If lLocalDatasource Is Nothing Then lLocalDatasource = Me.LocalWorkspace.GetDatasources(New EntityQueryCondition() {New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteDatasource.Name)}).FirstOrDefault
            Return lLocalDatasource
        End Function
        
        Private Function FindLocalTask(ByVal pRemoteTask As Task) As Task
            Dim lLocalTask As Task = Nothing
            'Search task by ID
            lLocalTask = Me.LocalWorkspace.GetTasks(New EntityQueryCondition() {New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pRemoteTask.Id)}).FirstOrDefault
            'Search task by name
            If lLocalTask Is Nothing Then lLocalTask = Me.LocalWorkspace.GetTasks(New EntityQueryCondition() {New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteTask.Name)}).FirstOrDefault
            Return lLocalTask
        End Function
        
        Private Function FindLocalReport(ByVal pRemoteReport As Report) As Report
            Dim lLocalReport As Report = Nothing
            'Search report by ID
            lLocalReport = Me.LocalWorkspace.GetReports(New EntityQueryCondition() {New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, pRemoteReport.Id)}).FirstOrDefault
            'Search report by name
            If lLocalReport Is Nothing Then lLocalReport = Me.LocalWorkspace.GetReports(New EntityQueryCondition() {New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteReport.Name)}).FirstOrDefault
            Return lLocalReport
        End Function
        
        ''' <summary>
        ''' Value tables are matched by Id across the whole repository, but by name only within the
        ''' local workspace.
        ''' </summary>
        Private Function FindLocalValueTable(ByVal pRemoteValueTable As ValueTable) As ValueTable
            Dim lLocalValueTable As ValueTable = Nothing
            'Search value table by ID
            lLocalValueTable = Me.Repository.QueryEntity(Of ValueTable)(pRemoteValueTable.Id)
            'Search value table by name
            If lLocalValueTable Is Nothing Then lLocalValueTable = Me.LocalWorkspace.GetValueTables(New EntityQueryCondition() {New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteValueTable.Name)}).FirstOrDefault
            Return lLocalValueTable
        End Function
        
        Private Function FindLocalUserDirectory(ByVal pRemoteUserDirectory As UserDirectory) As UserDirectory
            Dim lLocalUserDirectory As UserDirectory = Nothing
            'Search user directory by ID
            lLocalUserDirectory = Me.Repository.QueryEntity(Of UserDirectory)(pRemoteUserDirectory.Id)
            'Search user directory by name
            If lLocalUserDirectory Is Nothing Then lLocalUserDirectory = Me.Repository.QueryEntities(Of UserDirectory)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, pRemoteUserDirectory.Name)).FirstOrDefault
            Return lLocalUserDirectory
        End Function
        
        Friend Function GetEntitiesToPersist() As IEnumerable(Of RootEntity)
            Dim lResult As New List(Of RootEntity)
            ' Returns a copy, so callers cannot change the context's own list.
            lResult.AddRange(Me.EntitiesToPersist)
            Return lResult
        End Function
        Private Sub AddWorkspaceCouldNotBeFoundNotification(ByVal pRemoteWorkspace As Workspace)
            Me.ErrorNotifications.Add(New Notification(Notification.NotificationType.Exception, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.WorkspaceCouldNotBeFound.Message@]", New LocalizableString() {pRemoteWorkspace.Name}), String.Empty, String.Empty))
        End Sub
        Private Sub AddDatasourceCouldNotBeFoundNotification(ByVal pRemoteDatasource As Datasource)
            Me.ErrorNotifications.Add(New Notification(Notification.NotificationType.Exception, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.DatasourceCouldNotBeFound.Message@]", New LocalizableString() {pRemoteDatasource.Name}), String.Empty, String.Empty))
        End Sub
        Private Sub AddReportCouldNotBeFoundNotification(ByVal pRemoteReport As Report)
            Me.ErrorNotifications.Add(New Notification(Notification.NotificationType.Exception, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.ReportCouldNotBeFound.Message@]", New LocalizableString() {pRemoteReport.Name}), String.Empty, String.Empty))
        End Sub
        Private Sub AddTaskCouldNotBeFoundNotification(ByVal pRemoteTask As Task)
            Me.ErrorNotifications.Add(New Notification(Notification.NotificationType.Exception, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.TaskCouldNotBeFound.Message@]", New LocalizableString() {pRemoteTask.Name}), String.Empty, String.Empty))
        End Sub
        Private Sub AddUserCouldNotBeFoundNotification(ByVal pReference As EntityReference)
            Me.WarningNotifications.Add(New Notification(Notification.NotificationType.Warning, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Warnings.UserCouldNotBeFound.Message@]", New LocalizableString() {pReference.ReferencedEntity.CastAs(Of User).Name, pReference.Path.GetCaption(EntityReferencePath.EntityReferencePathCaptionType.FullPath, Nothing, Nothing)}), String.Empty, String.Empty))
        End Sub
        Private Sub AddUserGroupCouldNotBeFoundNotification(ByVal pReference As EntityReference)
            Me.WarningNotifications.Add(New Notification(Notification.NotificationType.Warning, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Warnings.UserGroupCouldNotBeFound.Message@]", New LocalizableString() {pReference.ReferencedEntity.CastAs(Of UserGroup).Name, pReference.Path.GetCaption(EntityReferencePath.EntityReferencePathCaptionType.FullPath, Nothing, Nothing)}), String.Empty, String.Empty))
        End Sub
        Private Sub AddGlobalPageSizeCouldNotBeFoundNotification(ByVal pRemoteGlobalPageSize As GlobalPageSize)
            Me.ErrorNotifications.Add(New Notification(Notification.NotificationType.Exception, String.Empty, New LocalizableString("[@Core.Phrase.Deployment.Notification.Errors.GlobalPageSizeCouldNotBeFound.Message@]", New LocalizableString() {pRemoteGlobalPageSize.Name}), String.Empty, String.Empty))
        End Sub
    End Class
    
    ''' <summary>Determines how a property condition is evaluated in a query.</summary>
    Private Enum RootEntityQueryPropertyConditionType As Byte
        ''' <summary>Query by table attribute.</summary>
        TableAttribute = 1
        ''' <summary>Query by indexed attribute.</summary>
        IndexedAttribute = 0
    End Enum
    
    ''' <summary>Indicates which kind of information the requesting database interaction requires.</summary>
    Private Enum RootEntityQueryType As Byte
        ''' <summary>The requesting database interaction requires full entity data.</summary>
        Read = 0
        ''' <summary>The requesting database interaction only counts entities.</summary>
        Count = 1
    End Enum
    
End Class

End Namespace
