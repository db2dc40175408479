' Copies a set of workspace entities into a named target workspace inside one exclusive repository
' write context, and reports the outcome through a PublisherResult. Publish drives the flow. For
' the internal-copy policies it first gives the source entities fresh Ids, then checks for Id or
' name collisions. It builds target entities with the AddPublished methods, repoints their
' references with UpdateReferences, and persists everything in one batch ordered so that
' referenced entities come first. The nested PublisherContext holds the shared state: the target
' workspace, the map from source Id to target entity, and the lists of published, existing,
' missing and removed entities. Publish returns the context's result early, before saving, when it
' finds collisions or missing references.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Repository
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data
Namespace Publishing
    ''' <summary>
    ''' Every member is Shared, and all per-call state lives in the PublisherContext that Publish
    ''' creates.
    ''' </summary>
    Friend Class Publisher

        ''' <summary>Publishes Entities from a source Workspace to a target Workspace.</summary>
        ''' <param name="pEntities">A list of entities to publish (Workspace, Datasources, Reports, ...). 
        ''' This list will be completed with the referenced entities.</param>
        ''' <param name="pTargetWorkspaceName">The name of the target workspace.</param>
        ''' <param name="pPolicy">The policy to use.</param>
        ''' <param name="pDeployment">The deployment information.</param>
        ''' <returns>A PublisherResult object containing all the information about the publishing.</returns>
        ''' <remarks>When an entity exists in both the source and target workspaces, the publishing will be performed based on the value of the Policy parameter: referenced Datasource entities will "replace" the existing entities with the same name and other reference entities will keep the existing ones untouched. The source entity will replace the target entity in the target workspace.</remarks>
        Friend Shared Function Publish(ByVal pEntities As IEnumerable(Of WorkspaceEntity), ByVal pTargetWorkspaceName As String, ByVal pPolicy As PublisherPolicy, ByVal pDeployment As PastDeployment) As PublisherResult

            ' Maps each source entity's original Id to its newly generated Id. It is used only by
            ' the internal-copy policies and is released once the references have been rewritten.
            Dim lInitialEntitiesIds As Dictionary(Of Guid, Guid) = Nothing
            ' Holds each entity's original Id while that Id is being replaced, so the datasource
            ' clone can be given it back.
            Dim lEntityID As Guid = Guid.Empty
            Dim lPublisherContext As PublisherContext = Nothing
            Dim lTargetDataSourceCache As DatasourceCache = Nothing
            Dim lSourceDataSourceCache As DatasourceCache = Nothing
            ' Keys are the renumbered source datasources. Values are clones that still carry the
            ' original Id, kept so that the original datasource cache can be found and copied
            ' later.
            Dim lCopiedDatasources As New Dictionary(Of Datasource, Datasource)

            ' The exclusive write context stays open for the whole call, so every early Return and
            ' every thrown exception below disposes it.
            Using lWriteContext = RuntimeContext.Repository.CreateExclusiveWriteContext

                ' Creating the context resolves the target workspace and can throw before any
                ' other work is done.
                lPublisherContext = New PublisherContext(pTargetWorkspaceName, pPolicy)
                ' Internal copies renumber the source entities in memory, so Id matching in the
                ' FindTarget methods cannot hit the originals and only name matches remain.
                ' Example: a datasource with Id A gets a new Id A2, and a clone that keeps Id A is
                ' stored in lCopiedDatasources.
                If pPolicy = PublisherPolicy.InternalCopyWithoutOverwrite OrElse pPolicy = PublisherPolicy.InternalCopyWithOverwrite Then
                    lInitialEntitiesIds = New Dictionary(Of Guid, Guid)
                    For Each lSourceEntityToSet In pEntities
                        lEntityID = lSourceEntityToSet.Id
                        ' Writing the new Id into the map and reading it back gives the source
                        ' entity its new Id. If the same Id appeared twice in pEntities, the later
                        ' mapping would overwrite the earlier one.
                        lInitialEntitiesIds(lSourceEntityToSet.Id) = Guid.NewGuid
                        lSourceEntityToSet.Id = lInitialEntitiesIds(lSourceEntityToSet.Id)
                        If TypeOf lSourceEntityToSet Is Datasource Then
                            ' The clone is taken after the Id change, so the next line sets its Id
                            ' back to the saved original value.
                            lCopiedDatasources(lSourceEntityToSet) = lSourceEntityToSet.GetClone()
                            lCopiedDatasources(lSourceEntityToSet).Id = lEntityID
                        End If
                    Next

                    'Adaptation of the entity references
                    For Each lEntityToChange In pEntities
                        ' A reference whose target still carries an old Id, which is a key in the
                        ' map, is renumbered to match. A reference to an object already renumbered
                        ' now has a new Id that is not a key, so it is left alone.
                        For Each lSourceEntityRef In lEntityToChange.GetReferences(EntityReferenceType.Root)
                            If lInitialEntitiesIds.ContainsKey(lSourceEntityRef.ReferencedEntity.Id) Then
                                lSourceEntityRef.ReferencedEntity.Id = lInitialEntitiesIds(lSourceEntityRef.ReferencedEntity.Id)
                            End If
                        Next
                    Next

                    lInitialEntitiesIds = Nothing
                End If
                ' With InternalCopyWithOverwrite this collision check is skipped, and matching
                ' target entities are overwritten later by CopyFrom. Every other policy records
                ' each source entity that already has a match in the target workspace.
                If pPolicy <> PublisherPolicy.InternalCopyWithOverwrite Then
                    For Each lSourceEntity As WorkspaceEntity In pEntities
                        If TypeOf lSourceEntity Is Datasource Then
                            ' The FindTarget methods also store any match in
                            ' TargetEntitiesBySourceEntityId, so after this loop the map can
                            ' already hold existing target entities.
                            If lPublisherContext.FindTargetDatasource(lSourceEntity) IsNot Nothing Then lPublisherContext.RegisterExistingEntity(lSourceEntity)
                        ElseIf TypeOf lSourceEntity Is Report Then
                            If lPublisherContext.FindTargetReport(lSourceEntity) IsNot Nothing Then lPublisherContext.RegisterExistingEntity(lSourceEntity)
                        ElseIf TypeOf lSourceEntity Is Task Then
                            If lPublisherContext.FindTargetTask(lSourceEntity) IsNot Nothing Then lPublisherContext.RegisterExistingEntity(lSourceEntity)
                        ElseIf TypeOf lSourceEntity Is ValueTable Then
                            If lPublisherContext.FindTargetValueTable(lSourceEntity) IsNot Nothing Then lPublisherContext.RegisterExistingEntity(lSourceEntity)
                        Else
                            ' Only the four types above pass this check. E-mail servers and user
                            ' directories passed in directly are rejected here unless the policy
                            ' is InternalCopyWithOverwrite.
                            Throw New Exception("The entity type '" & lSourceEntity.Definition.EntityTypeName & "' cannot be published.")
                        End If
                    Next
                End If

                ' Any collision ends the call before anything is built or saved, and the caller
                ' sees the collisions in the result's existing-entities list.
                If lPublisherContext.ExistingEntities.Count <> 0 Then Return lPublisherContext.ToResult()

                'Set up list of objects to publish
                For Each lSourceEntity As WorkspaceEntity In pEntities
                    ' Fills TargetEntitiesBySourceEntityId and EntitiesToPublish. Under
                    ' RemoteDeployment it also pulls in the value tables, e-mail servers and user
                    ' directories that the entity references.
                    AddPublishedEntity(lSourceEntity, lPublisherContext)
                Next

                'Update the cached data sources
                If pPolicy = PublisherPolicy.InternalCopyWithOverwrite OrElse pPolicy = PublisherPolicy.InternalCopyWithoutOverwrite Then
                    ' Each copied datasource whose original had a cache gets that cache carried
                    ' over to its target, either as a new copy or merged into the target's
                    ' existing cache.
                    For Each lCachedDatasource As Datasource In pEntities.OfType(Of Datasource)
                        ' The key is the renumbered Id, because that is the Id under which
                        ' AddPublishedDatasource stored the target.
                        If lPublisherContext.TargetEntitiesBySourceEntityId.ContainsKey(lCachedDatasource.Id) Then
                            lTargetDataSourceCache = DirectCast(lPublisherContext.TargetEntitiesBySourceEntityId(lCachedDatasource.Id), Datasource).GetCache()
                            ' GetCache is called on the clone that kept the original Id, not on
                            ' the renumbered source entity.
                            lSourceDataSourceCache = lCopiedDatasources(lCachedDatasource).GetCache()
                            If lSourceDataSourceCache IsNot Nothing Then
                                If lTargetDataSourceCache Is Nothing Then
                                    ' When the target has no cache yet, a copy of the source cache
                                    ' is used; otherwise the existing target cache receives the
                                    ' source content through CopyFrom.
                                    lTargetDataSourceCache = CType(lSourceDataSourceCache.GetCopy(), DatasourceCache)
                                Else
                                    lTargetDataSourceCache.CopyFrom(lSourceDataSourceCache)
                                End If
                                ' ReplaceReferences is called with the clone and the target
                                ' datasource. The cache is then registered so that it is saved and
                                ' its references are updated in the next step.
                                lTargetDataSourceCache.ReplaceReferences(lCopiedDatasources(lCachedDatasource), lPublisherContext.TargetEntitiesBySourceEntityId(lCachedDatasource.Id))
                                lPublisherContext.RegisterPublishedEntity(lTargetDataSourceCache)
                            End If
                        End If
                    Next lCachedDatasource
                End If

                'Update references
                For Each lPublishedEntity As RootEntity In lPublisherContext.EntitiesToPublish
                    ' Runs on the target entities, whose references still point at source
                    ' entities. The source-Id map and the FindTarget lookups resolve those
                    ' references to their target counterparts.
                    UpdateReferences(lPublishedEntity, lPublisherContext)
                Next lPublishedEntity

                'References missing in the target workspace
                If lPublisherContext.MissingReferences.Count <> 0 Then Return lPublisherContext.ToResult()

                'Save the entities in the target workspace
                Dim lRepositoryOperations As New List(Of RepositoryOperation)
                ' The ordering puts each entity after the entities it references within the batch,
                ' so referenced rows are persisted first.
                For Each lEntityToPublish As RootEntity In lPublisherContext.GetOrderedEntitiesToPublish
                    lRepositoryOperations.Add(New PersistRepositoryOperation(lEntityToPublish))
                Next lEntityToPublish

                If pPolicy = PublisherPolicy.RemoteDeployment Then
                    ' The deployment record is added last, and only under RemoteDeployment.
                    lRepositoryOperations.Add(New PersistRepositoryOperation(pDeployment))
                End If

                ' All operations go in one Batch call. A failed result is turned into an exception
                ' below, which also leaves the Using block.
                Dim lResult As RepositoryOperationResult = RuntimeContext.Repository.Batch(lRepositoryOperations.ToArray())
                If Not lResult.Success Then
                    ' Each failure type gets its own message. Validation problems are rendered as
                    ' HTML from the localized notification, and a missing required reference is
                    ' reported with its type name and Id.
                    Select Case lResult.Type
                        Case RepositoryOperationResult.RepositoryOperationResultType.Exception
                            Throw New Exception("The deployment has failed.", lResult.Exception)
                        Case RepositoryOperationResult.RepositoryOperationResultType.EntityValidationFailed
                            Throw New Exception("The deployment has failed because of the following validation problem: " & Environment.NewLine & lResult.ValidationResult.GetNotification.GetLocalizedNotification.ToHtmlCode)
                        Case RepositoryOperationResult.RepositoryOperationResultType.RequiredReferencedEntityDoesNotExist
                            Throw New Exception("The deployment has failed because required referenced entity '" & lResult.MissingReferencedEntity.GetType.Name & "' with ID '" & lResult.MissingReferencedEntity.Id.ToString & "' does not exist in the target repository.")
                        Case Else
                            Throw New Exception("The deployment has failed.")
                    End Select
                End If
                lResult = Nothing
                lRepositoryOperations = Nothing

                ' On success the result has the same shape as the early exits, but with empty
                ' existing and missing lists, since both counts were checked to be zero above.
                Return lPublisherContext.ToResult()

            End Using  '(ExclusiveWriteContext)

        End Function

        ''' <summary>Adds the data to publish concerning the given entity.</summary>
        Private Shared Sub AddPublishedEntity(ByVal pEntity As RootEntity, ByVal pContext As PublisherContext)

            ' Set by each matching branch. The checks are independent If statements rather than
            ' ElseIf, so an entity matching more than one type would go through every matching
            ' branch.
            Dim lTypeIdentified As Boolean = False

            'Processed entity is a data source
            If TypeOf pEntity Is Datasource Then
                AddPublishedDatasource(pEntity, pContext)
                lTypeIdentified = True
            End If

            'Processed entity is a report
            If TypeOf pEntity Is Report Then
                AddPublishedReport(pEntity, pContext)
                lTypeIdentified = True
            End If

            'Processed entity is a task
            If TypeOf pEntity Is Task Then
                AddPublishedTask(pEntity, pContext)
                lTypeIdentified = True
            End If

            'Processed entity is a value table
            If TypeOf pEntity Is ValueTable Then
                AddPublishedValueTable(pEntity, pContext)
                lTypeIdentified = True
            End If

            If TypeOf pEntity Is EMailServer Then
                AddPublishedEMailServer(pEntity, pContext)
                lTypeIdentified = True
            End If

            If TypeOf pEntity Is UserDirectory Then
                AddPublishedUserDirectory(pEntity, pContext)
                lTypeIdentified = True
            End If

            'Not a supported entity type.
            If lTypeIdentified = False Then Throw New Exception("Entities of type '" & pEntity.Definition.EntityTypeName & "' cannot be published.")

            ' Traverse the relationships
            If pContext.Policy = PublisherPolicy.RemoteDeployment Then
                ' Only RemoteDeployment follows references, and only to value tables, e-mail
                ' servers and user directories; datasources, reports and tasks are not pulled in
                ' this way. Each AddPublished method ignores an entity whose Id is already mapped,
                ' so a repeated reference adds no second target entity.
                For Each lChildReference In pEntity.GetReferences(EntityReferenceType.Root)

                    'ValueTable
                    If TypeOf lChildReference.ReferencedEntity Is ValueTable Then
                        AddPublishedEntity(lChildReference.ReferencedEntity, pContext)
                    End If
                    'EMailServer
                    If TypeOf lChildReference.ReferencedEntity Is EMailServer Then
                        AddPublishedEntity(lChildReference.ReferencedEntity, pContext)
                    End If

                    'User directory 
                    If TypeOf lChildReference.ReferencedEntity Is UserDirectory Then
                        AddPublishedEntity(lChildReference.ReferencedEntity, pContext)
                    End If
                Next lChildReference
            End If

        End Sub

        ''' <summary>Adds the referenced data sources to publish.</summary>
        Private Shared Sub AddPublishedDatasource(ByVal pDatasource As Datasource, ByVal pContext As PublisherContext)

            Dim lTargetDatasource As Datasource = Nothing

            ' A datasource that is already mapped is skipped. Otherwise the target datasource
            ' matching by Id or name is overwritten with the source content through CopyFrom, or
            ' the source is cloned when the target has none. Either way the result is mapped and
            ' queued for saving.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pDatasource.Id) Then
                lTargetDatasource = pContext.FindTargetDatasource(pDatasource)
                If lTargetDatasource Is Nothing Then
                    lTargetDatasource = CType(pDatasource.GetClone(), Datasource)
                Else
                    lTargetDatasource.CopyFrom(pDatasource)
                End If
                ' Reassigns the entry that FindTargetDatasource may already have set, so the map
                ' now also covers the clone case.
                pContext.TargetEntitiesBySourceEntityId(pDatasource.Id) = lTargetDatasource
                pContext.RegisterPublishedEntity(lTargetDatasource)
            End If

        End Sub

        ''' <summary>Adds the referenced report to publish.</summary>
        Private Shared Sub AddPublishedReport(ByVal pReport As Report, ByVal pContext As PublisherContext)

            Dim lTargetReport As Report = Nothing
            ' Same pattern as for datasources: a matching target report is reused and overwritten,
            ' or the source is cloned when the target has none.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pReport.Id) Then
                lTargetReport = pContext.FindTargetReport(pReport)
                If lTargetReport Is Nothing Then
                    lTargetReport = CType(pReport.GetClone(), Report)
                Else
                    lTargetReport.CopyFrom(pReport)
                End If
                pContext.TargetEntitiesBySourceEntityId(pReport.Id) = lTargetReport
                pContext.RegisterPublishedEntity(lTargetReport)
            End If

        End Sub


        ''' <summary>Adds the referenced task to publish.</summary>
        Private Shared Sub AddPublishedTask(ByVal pTask As Task, ByVal pContext As PublisherContext)

            Dim lTargetTask As Task = Nothing
            ' Holds the target task's execution plans, captured before CopyFrom replaces them.
            Dim lTargetExecutionPlanList As New List(Of ExecutionPlan)
            ' Keeps its default value unless an existing target task is found.
            Dim lDateTime As New NeutralDateTime
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pTask.Id) Then
                lTargetTask = pContext.FindTargetTask(pTask)
                If lTargetTask Is Nothing Then
                    lTargetTask = CType(pTask.GetClone(), Task)
                    ' A new task published by RemoteDeployment starts without execution plans,
                    ' while other policies keep the cloned plans.
                    If pContext.Policy = PublisherPolicy.RemoteDeployment Then
                        lTargetTask.ExecutionPlans.Clear()
                    End If
                Else
                    ' Captured before CopyFrom so that RemoteDeployment can restore the target's
                    ' own plans and last execution time afterwards. Other policies keep whatever
                    ' CopyFrom produced.
                    lTargetExecutionPlanList.AddRange(lTargetTask.ExecutionPlans)
                    'in case of remote deployment : keep the last execution date/time of the target task
                    lDateTime = lTargetTask.LastExecutionDateTimeUtc
                    lTargetTask.CopyFrom(pTask)
                    If pContext.Policy = PublisherPolicy.RemoteDeployment Then
                        ' Clearing and then calling AddRange restores exactly the plans the target
                        ' had before the copy.
                        lTargetTask.ExecutionPlans.Clear()
                        lTargetTask.ExecutionPlans.AddRange(lTargetExecutionPlanList)
                        ' Restores the value captured before CopyFrom.
                        lTargetTask.LastExecutionDateTimeUtc = lDateTime
                    End If
                End If
                pContext.TargetEntitiesBySourceEntityId(pTask.Id) = lTargetTask
                pContext.RegisterPublishedEntity(lTargetTask)
            End If
        End Sub

        ''' <summary>Adds the referenced value table to publish.</summary>
        Private Shared Sub AddPublishedValueTable(ByVal pValueTable As ValueTable, ByVal pContext As PublisherContext)

            Dim lTargetValueTable As ValueTable = Nothing
            ' Same pattern as for reports: an existing value table with the same Id or name is
            ' overwritten, otherwise the source is cloned.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pValueTable.Id) Then
                lTargetValueTable = pContext.FindTargetValueTable(pValueTable)
                If lTargetValueTable Is Nothing Then
                    lTargetValueTable = CType(pValueTable.GetClone(), ValueTable)
                Else
                    lTargetValueTable.CopyFrom(pValueTable)
                End If
                pContext.TargetEntitiesBySourceEntityId(pValueTable.Id) = lTargetValueTable
                pContext.RegisterPublishedEntity(lTargetValueTable)
            End If

        End Sub

        ''' <summary>Adds the referenced e-mail server to publish.</summary>
        Private Shared Sub AddPublishedEMailServer(ByVal pEMailServer As EMailServer, ByVal pContext As PublisherContext)

            Dim lTargetEMailServer As EMailServer = Nothing
            ' Unlike datasources, an existing e-mail server is only mapped, not copied or queued,
            ' so references are redirected to it but it is not saved again. Only a server with no
            ' match is cloned and published, and the search covers the whole repository rather
            ' than just the target workspace.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pEMailServer.Id) Then
                lTargetEMailServer = pContext.FindTargetEMailServer(pEMailServer)
                If lTargetEMailServer Is Nothing Then
                    lTargetEMailServer = CType(pEMailServer.GetClone(), EMailServer)
                    pContext.TargetEntitiesBySourceEntityId(pEMailServer.Id) = lTargetEMailServer
                    pContext.RegisterPublishedEntity(lTargetEMailServer)
                Else
                    'Existing e-mail server: keep it untouched
                    pContext.TargetEntitiesBySourceEntityId(pEMailServer.Id) = lTargetEMailServer
                End If
            End If

        End Sub

        ''' <summary>Adds the referenced user directory to publish.</summary>
        Private Shared Sub AddPublishedUserDirectory(ByVal pUserDirectory As UserDirectory, ByVal pContext As PublisherContext)

            Dim lTargetUserDirectory As UserDirectory = Nothing
            ' Same rule as for e-mail servers: an existing directory found by Id or name anywhere
            ' in the repository is reused, and the source is cloned and published only when none
            ' exists.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pUserDirectory.Id) Then
                lTargetUserDirectory = pContext.FindTargetUserDirectory(pUserDirectory)
                If lTargetUserDirectory Is Nothing Then
                    lTargetUserDirectory = CType(pUserDirectory.GetClone(), UserDirectory)
                    pContext.TargetEntitiesBySourceEntityId(pUserDirectory.Id) = lTargetUserDirectory
                    pContext.RegisterPublishedEntity(lTargetUserDirectory)
                Else
                    'Existing user directory: keep it untouched
                    pContext.TargetEntitiesBySourceEntityId(pUserDirectory.Id) = lTargetUserDirectory
                End If
            End If

        End Sub

        ''' <summary>Adds the referenced global variable to publish.</summary>
        Private Shared Sub AddPublishedGlobalVariable(ByVal pGlobalVariable As GlobalVariable, ByVal pContext As PublisherContext)

            Dim lTargetGlobalVariable As GlobalVariable = Nothing
            ' Same rule as for e-mail servers, with the lookup running over all global variables
            ' in the repository.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pGlobalVariable.Id) Then
                lTargetGlobalVariable = pContext.FindTargetGlobalVariable(pGlobalVariable)
                If lTargetGlobalVariable Is Nothing Then
                    lTargetGlobalVariable = CType(pGlobalVariable.GetClone(), GlobalVariable)
                    pContext.TargetEntitiesBySourceEntityId(pGlobalVariable.Id) = lTargetGlobalVariable
                    pContext.RegisterPublishedEntity(lTargetGlobalVariable)
                Else
                    'Existing global variable: keep it untouched
                    pContext.TargetEntitiesBySourceEntityId(pGlobalVariable.Id) = lTargetGlobalVariable
                End If
            End If

        End Sub

        ''' <summary>Adds the referenced global style to publish.</summary>
        Private Shared Sub AddPublishedGlobalStyle(ByVal pGlobalStyle As GlobalStyle, ByVal pContext As PublisherContext)

            Dim lTargetGlobalStyle As GlobalStyle = Nothing
            ' Same rule as for global variables, applied to global styles.
            If Not pContext.TargetEntitiesBySourceEntityId.ContainsKey(pGlobalStyle.Id) Then
                lTargetGlobalStyle = pContext.FindTargetGlobalStyle(pGlobalStyle)
                If lTargetGlobalStyle Is Nothing Then
                    lTargetGlobalStyle = CType(pGlobalStyle.GetClone(), GlobalStyle)
                    pContext.TargetEntitiesBySourceEntityId(pGlobalStyle.Id) = lTargetGlobalStyle
                    pContext.RegisterPublishedEntity(lTargetGlobalStyle)
                Else
                    'Existing global style: keep it untouched
                    pContext.TargetEntitiesBySourceEntityId(pGlobalStyle.Id) = lTargetGlobalStyle
                End If
            End If

        End Sub

        ''' <summary>Updates the references of each published entity to its target.</summary>
        Private Shared Sub UpdateReferences(ByVal pEntity As RootEntity, ByVal pContext As PublisherContext)

            Dim lTargetEntity As RootEntity = Nothing
            ' Each reference is resolved by the type of the entity it points at. Workspace
            ' references go to the target workspace; the others go through the matching FindTarget
            ' method, which checks the source-Id map first and then searches by Id or name.
            For Each lReference In pEntity.GetReferences(EntityReferenceType.Root)
                ' Reset for each reference, so a referenced type with no branch below ends up as
                ' Nothing and is handled like an unresolved reference.
                lTargetEntity = Nothing
                'Workspace
                If TypeOf lReference.ReferencedEntity Is Workspace Then lTargetEntity = pContext.TargetWorkspace
                'Data source
                If TypeOf lReference.ReferencedEntity Is Datasource Then lTargetEntity = pContext.FindTargetDatasource(DirectCast(lReference.ReferencedEntity, Datasource))
                'report
                If TypeOf lReference.ReferencedEntity Is Report Then lTargetEntity = pContext.FindTargetReport(DirectCast(lReference.ReferencedEntity, Report))
                'Task
                If TypeOf lReference.ReferencedEntity Is Task Then lTargetEntity = pContext.FindTargetTask(DirectCast(lReference.ReferencedEntity, Task))
                'valuetable
                If TypeOf lReference.ReferencedEntity Is ValueTable Then lTargetEntity = pContext.FindTargetValueTable(DirectCast(lReference.ReferencedEntity, ValueTable))
                'email server
                If TypeOf lReference.ReferencedEntity Is EMailServer Then lTargetEntity = pContext.FindTargetEMailServer(DirectCast(lReference.ReferencedEntity, EMailServer))
                'User directory
                If TypeOf lReference.ReferencedEntity Is UserDirectory Then lTargetEntity = pContext.FindTargetUserDirectory(DirectCast(lReference.ReferencedEntity, UserDirectory))
                'user
                If TypeOf lReference.ReferencedEntity Is User Then lTargetEntity = pContext.FindTargetUser(DirectCast(lReference.ReferencedEntity, User))
                'group
                If TypeOf lReference.ReferencedEntity Is UserGroup Then lTargetEntity = pContext.FindTargetUserGroup(DirectCast(lReference.ReferencedEntity, UserGroup))
                'global variable
                If TypeOf lReference.ReferencedEntity Is GlobalVariable Then lTargetEntity = pContext.FindTargetGlobalVariable(DirectCast(lReference.ReferencedEntity, GlobalVariable))
                'global style
                If TypeOf lReference.ReferencedEntity Is GlobalStyle Then lTargetEntity = pContext.FindTargetGlobalStyle(DirectCast(lReference.ReferencedEntity, GlobalStyle))


                ' An unresolved user or group reference can be dropped from the entity and
                ' recorded as removed instead of blocking the publish. Other unresolved references
                ' are recorded as missing, which makes Publish return before saving.
                If lTargetEntity Is Nothing Then
                    If TypeOf lReference.ReferencedEntity Is User OrElse TypeOf lReference.ReferencedEntity Is UserGroup AndAlso lReference.CascadedRemoval Then
                        lReference.RemoveReferencedEntity()
                        pContext.RegisterRemovedReference(lReference.ReferencedEntity)
                    Else
                        pContext.RegisterMissingReference(lReference.ReferencedEntity)
                    End If
                Else
                    ' The reference now points at the target entity, so the entity is saved with
                    ' references on the target side.
                    lReference.ReplaceReferencedEntity(lTargetEntity)
                End If
            Next lReference

        End Sub

        ''' <summary>
        ''' Holds the per-call state of one Publish: the target workspace, the policy, the map from
        ''' source Ids to target entities, and the result lists. Lookup results are cached in that
        ''' map, so later lookups for the same source Id return the same target object.
        ''' </summary>
        Private Class PublisherContext

            ''' <summary>
            ''' Backing field of TargetWorkspace, whose setter is private.
            ''' </summary>
            Private m_TargetWorkspace As Workspace

            ''' <summary>
            ''' Finds the target workspace by name among all workspaces in the repository, taking
            ''' the first match. Only RemoteDeployment creates a missing workspace, and it registers
            ''' the new workspace so it is saved with the batch. Any other policy throws when the
            ''' name is not found.
            ''' </summary>
            Friend Sub New(ByVal pTargetWorkspaceName As String, ByVal pPolicy As PublisherPolicy)

                m_TargetWorkspace = Nothing
                _Policy = PublisherPolicy.RemoteDeployment

                'Initialization
                _EntitiesToPublish = New EntityList(Of RootEntity)
                ' Keyed by source entity Id. It is filled both by the AddPublished methods and by
                ' every FindTarget method that finds a match.
                _TargetEntitiesBySourceEntityId = New Dictionary(Of Guid, RootEntity)
                _ExistingEntities = New EntityList(Of RootEntity)
                _MissingReferences = New EntityList(Of RootEntity)
                _RemovedReferences = New EntityList(Of RootEntity)
                'Save the policy (used to determine whether merges are allowed)
                _Policy = pPolicy

                'Find the workspace on target
                For Each lTargetWorkspace In RuntimeContext.Repository.QueryEntities(Of Workspace)()
                    ' The first workspace with this name wins.
                    If lTargetWorkspace.Name = pTargetWorkspaceName Then
                        Me.TargetWorkspace = lTargetWorkspace
                        Exit For
                    End If
                Next lTargetWorkspace
                'If the target workspace doesn't exist, create it
                If Me.TargetWorkspace Is Nothing AndAlso pPolicy = PublisherPolicy.RemoteDeployment Then
                    Me.TargetWorkspace = New Workspace
                    Me.TargetWorkspace.Name = pTargetWorkspaceName
                    ' Registered before any other entity, so it is the first item in
                    ' EntitiesToPublish.
                    RegisterPublishedEntity(Me.TargetWorkspace)
                End If
                'Workspace still missing?
                If Me.TargetWorkspace Is Nothing Then Throw New Exception("The target workspace '" & pTargetWorkspaceName & "' does not exist.")

            End Sub

#Region "Data Publishing"

            ''' <summary>Returns an ordered collection of entities to publish, so that referenced entities are always returned before the entities referencing them.</summary>
            Friend Function GetOrderedEntitiesToPublish() As IEnumerable(Of RootEntity)

                ' Repeated passes move every entity that references no still-remaining entity into
                ' the output. Removals happen during a pass, so an entity can be placed in the
                ' same pass as the entities it depends on. Example: for [R, D, W], where report R
                ' references datasource D and D references workspace W, pass one moves W, pass two
                ' moves D, and pass three moves R, giving W, D, R. With the order [W, D, R], a
                ' single pass is enough.
                Dim lRemainingEntities As New List(Of RootEntity)(Me.EntitiesToPublish)
                Dim lOrderedEntities As New List(Of RootEntity)

                'Process until all entities are added to the ordered collection
                Do
                    ' Add entities for which all dependencies (child data) are already in the list
                    For Each lRemainingEntity In lRemainingEntities.ToList()
                        ' References are matched by Id against the entities still waiting, so
                        ' references to entities already ordered, or to entities outside this
                        ' publish, do not hold an entity back.
                        If CountReferences(lRemainingEntity, lRemainingEntities) = 0 Then
                            lRemainingEntities.Remove(lRemainingEntity)
                            lOrderedEntities.Add(lRemainingEntity)
                        End If
                    Next lRemainingEntity

                Loop Until lRemainingEntities.Count = 0
                Return lOrderedEntities
            End Function

            ''' <summary>Counts the number of references from one entity to others.</summary>
            ''' <param name="pEntity">The source entity.</param>
            ''' <param name="pEntities">The target entities.</param>
            ''' <returns>The number of references between the source entity and all target entities.</returns>
            Private Function CountReferences(ByVal pEntity As RootEntity, ByVal pEntities As IEnumerable(Of RootEntity)) As Integer

                Dim lResult As Integer = 0

                ' Copied into an EntityList on each call so that the Id-based Contains can be
                ' used.
                Dim lEntities As New EntityList(Of RootEntity)
                lEntities.AddRange(pEntities)

                ' Counts once per reference, so two references to the same waiting entity count as
                ' 2.
                For Each lReference In pEntity.GetReferences(EntityReferenceType.Root)
                    If lEntities.Contains(lReference.ReferencedEntity.Id) Then
                        lResult += 1
                    End If
                Next lReference

                Return lResult

            End Function

            ''' <summary>Registers the entity to be published to the target repository.</summary>
            Friend Sub RegisterPublishedEntity(ByVal pEntity As RootEntity)
                ' Duplicates are detected by Id, so when a second object with the same Id is
                ' registered, only the first is kept.
                If Not Me.EntitiesToPublish.Contains(pEntity.Id) Then
                    Me.EntitiesToPublish.Add(pEntity)
                End If
            End Sub

            ''' <summary>Registers the entity already present in the target repository.</summary>
            Friend Sub RegisterExistingEntity(ByVal pEntity As RootEntity)
                ' Same Id-based de-duplication as in RegisterPublishedEntity.
                If Not Me.ExistingEntities.Contains(pEntity.Id) Then
                    Me.ExistingEntities.Add(pEntity)
                End If
            End Sub

            ''' <summary>Registers a reference to an entity that does not exist in the target workspace.</summary>
            ''' <param name="pEntity">The entity that is referenced but missing in the target workspace (can be of any type, and outside the target workspace).</param>
            Friend Sub RegisterMissingReference(ByVal pEntity As RootEntity)
                ' Same Id-based de-duplication, so each missing entity is reported once however
                ' many entities reference it.
                If Not Me.MissingReferences.Contains(pEntity.Id) Then
                    Me.MissingReferences.Add(pEntity)
                End If
            End Sub

            ''' <summary>Registers a reference from an entity of the target workspace to a published (source) entity that was not copied because the target managed to exist in the destination workspace.</summary>
            ''' <param name="pEntity">The referenced entity to remove from the target workspace entity.</param>
            Friend Sub RegisterRemovedReference(ByVal pEntity As RootEntity)
                ' Same Id-based de-duplication as the other Register methods.
                If Not Me.RemovedReferences.Contains(pEntity.Id) Then
                    Me.RemovedReferences.Add(pEntity)
                End If
            End Sub

            ''' <summary>Converts this publisher context to its corresponding result.</summary>
            Friend Function ToResult() As PublisherResult
                ' Built from the four lists as they stand when Publish returns, whether that is an
                ' early return or the return after saving.
                Return New PublisherResult(Me.EntitiesToPublish, Me.ExistingEntities, Me.MissingReferences, Me.RemovedReferences)
            End Function

#End Region

#Region "Target data querying"

            ''' <summary>Finds the corresponding datasource in the target workspace.</summary>
            Friend Function FindTargetDatasource(ByVal pDatasource As Datasource) As Datasource
                ' The source-Id map is checked first, so a source already resolved or published
                ' returns the same target, including a fresh clone not yet saved. Otherwise the
                ' first datasource in the target workspace with the same Id or the same name wins
                ' and is cached.
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pDatasource.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pDatasource.Id), Datasource)

                For Each lTargetDatasource In Me.TargetWorkspace.GetDatasources
                    If lTargetDatasource.Id = pDatasource.Id OrElse lTargetDatasource.Name = pDatasource.Name Then
                        Me.TargetEntitiesBySourceEntityId(pDatasource.Id) = lTargetDatasource
                        Return lTargetDatasource
                    End If
                Next lTargetDatasource

                Return Nothing
            End Function

            ''' <summary>Finds the corresponding datasource cache in the target workspace.</summary>
            Friend Function FindTargetDatasourceCache(ByVal pLocalDatasource As Datasource) As DatasourceCache

                'First, look to the future entity caches
                For Each lEntityToPublish In Me.EntitiesToPublish
                    'Datasource cache
                    If TypeOf lEntityToPublish Is DatasourceCache Then
                        ' Pending caches take precedence, so a cache registered during this
                        ' publish is found before any cache already stored in the repository.
                        If DirectCast(lEntityToPublish, DatasourceCache).Datasource.Id = pLocalDatasource.Id Then
                            Return DirectCast(lEntityToPublish, DatasourceCache)
                        End If
                    End If
                Next lEntityToPublish

                'Then, look to repository datasource caches
                For Each lTargetCache In Me.TargetWorkspace.GetDatasourceCaches
                    ' Falls back to the caches already in the target workspace, matched by their
                    ' datasource Id.
                    If lTargetCache.Datasource.Id = pLocalDatasource.Id Then Return lTargetCache
                Next lTargetCache
                Return Nothing
            End Function

            ''' <summary>Finds the corresponding report in the target workspace.</summary>
            Friend Function FindTargetReport(ByVal pReport As Report) As Report
                ' Same lookup as for datasources, run over the target workspace's reports.
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pReport.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pReport.Id), Report)

                For Each lTargetReport In Me.TargetWorkspace.GetReports
                    If lTargetReport.Id = pReport.Id OrElse lTargetReport.Name = pReport.Name Then
                        Me.TargetEntitiesBySourceEntityId(pReport.Id) = lTargetReport
                        Return lTargetReport
                    End If
                Next lTargetReport

                Return Nothing
            End Function
            ''' <summary>Finds the corresponding task in the target workspace.</summary>
            Friend Function FindTargetTask(ByVal pTask As Task) As Task
                ' Same lookup as for datasources, run over the target workspace's tasks.
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pTask.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pTask.Id), Task)

                For Each lTargetTask In Me.TargetWorkspace.GetTasks
                    If lTargetTask.Id = pTask.Id OrElse lTargetTask.Name = pTask.Name Then
                        Me.TargetEntitiesBySourceEntityId(pTask.Id) = lTargetTask
                        Return lTargetTask
                    End If
                Next lTargetTask

                Return Nothing
            End Function

            ''' <summary>Finds the corresponding value table in the target workspace.</summary>
            Friend Function FindTargetValueTable(ByVal pValueTable As ValueTable) As ValueTable
                ' Same lookup as for datasources, run over the target workspace's value tables.
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pValueTable.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pValueTable.Id), ValueTable)

                For Each lTargetValueTable In Me.TargetWorkspace.GetValueTables
                    If lTargetValueTable.Id = pValueTable.Id OrElse lTargetValueTable.Name = pValueTable.Name Then
                        Me.TargetEntitiesBySourceEntityId(pValueTable.Id) = lTargetValueTable
                        Return lTargetValueTable
                    End If
                Next lTargetValueTable

                Return Nothing
            End Function

            ''' <summary>Finds the corresponding e-mail server in the target workspace.</summary>
            Friend Function FindTargetEMailServer(ByVal pEMailServer As EMailServer) As EMailServer
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pEMailServer.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pEMailServer.Id), EMailServer)

                ' Searches every e-mail server the repository returns, rather than only those in
                ' the target workspace.
                For Each lTargetEMailServer In RuntimeContext.Repository.QueryEntities(Of EMailServer)()
                    If lTargetEMailServer.Id = pEMailServer.Id OrElse lTargetEMailServer.Name = pEMailServer.Name Then
                        Me.TargetEntitiesBySourceEntityId(pEMailServer.Id) = lTargetEMailServer
                        Return lTargetEMailServer
                    End If
                Next lTargetEMailServer
                Return Nothing
            End Function

            ''' <summary>Finds the corresponding global variable in the target workspace.</summary>
            Friend Function FindTargetGlobalVariable(ByVal pGlobalVariable As GlobalVariable) As GlobalVariable
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pGlobalVariable.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pGlobalVariable.Id), GlobalVariable)

                ' Searches all global variables in the repository, matching by Id or name, and
                ' caches the first match.
                For Each lTargetGlobalVariable In RuntimeContext.Repository.QueryEntities(Of GlobalVariable)()
                    If lTargetGlobalVariable.Id = pGlobalVariable.Id OrElse lTargetGlobalVariable.Name = pGlobalVariable.Name Then
                        Me.TargetEntitiesBySourceEntityId(pGlobalVariable.Id) = lTargetGlobalVariable
                        Return lTargetGlobalVariable
                    End If
                Next lTargetGlobalVariable
                Return Nothing
            End Function

            ''' <summary>Finds the corresponding global style in the target workspace.</summary>
            Friend Function FindTargetGlobalStyle(ByVal pGlobalStyle As GlobalStyle) As GlobalStyle
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pGlobalStyle.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pGlobalStyle.Id), GlobalStyle)

                ' Searches all global styles in the repository, matching by Id or name, and caches
                ' the first match.
                For Each lTargetGlobalStyle In RuntimeContext.Repository.QueryEntities(Of GlobalStyle)()
                    If lTargetGlobalStyle.Id = pGlobalStyle.Id OrElse lTargetGlobalStyle.Name = pGlobalStyle.Name Then
                        Me.TargetEntitiesBySourceEntityId(pGlobalStyle.Id) = lTargetGlobalStyle
                        Return lTargetGlobalStyle
                    End If
                Next lTargetGlobalStyle
                Return Nothing
            End Function

            ''' <summary>Finds the corresponding user directory in the target workspace.</summary>
            Friend Function FindTargetUserDirectory(ByVal pUserDirectory As UserDirectory) As UserDirectory
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pUserDirectory.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pUserDirectory.Id), UserDirectory)

                ' Searches all user directories in the repository, matching by Id or name, and
                ' caches the first match.
                For Each lTargetUserDirectory In RuntimeContext.Repository.QueryEntities(Of UserDirectory)()
                    If lTargetUserDirectory.Id = pUserDirectory.Id OrElse lTargetUserDirectory.Name = pUserDirectory.Name Then
                        Me.TargetEntitiesBySourceEntityId(pUserDirectory.Id) = lTargetUserDirectory
                        Return lTargetUserDirectory
                    End If
                Next lTargetUserDirectory
                Return Nothing
            End Function


            ''' <summary>Finds the corresponding user in the target workspace.</summary>
            Friend Function FindTargetUser(ByVal pUser As User) As User
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pUser.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pUser.Id), User)

                Dim lQueryEntity As User = Nothing

                'Find by ID 
                lQueryEntity = RuntimeContext.Repository.QueryEntity(Of User)(pUser.Id)
                ' A user found by Id is returned directly without being stored in the source-Id
                ' map.
                If lQueryEntity IsNot Nothing Then
                    Return lQueryEntity
                End If
                ' Otherwise the first user that matches on any one criterion wins: the same Id,
                ' the same name, the same non-blank match code, the same Windows account name when
                ' both users have one, or the same custom username when both use custom
                ' credentials.
                For Each lTargetUser In RuntimeContext.Repository.QueryEntities(Of User)()
                    If lTargetUser.Id = pUser.Id _
                    OrElse lTargetUser.Name = pUser.Name _
                    OrElse (lTargetUser.MatchCode.Trim <> String.Empty AndAlso lTargetUser.MatchCode = pUser.MatchCode) _
                    OrElse (lTargetUser.HasWindowsAccount AndAlso pUser.HasWindowsAccount AndAlso lTargetUser.WindowsAccountName = pUser.WindowsAccountName) _
                    OrElse (lTargetUser.HasCustomCredentials AndAlso pUser.HasCustomCredentials AndAlso lTargetUser.CustomUsername = pUser.CustomUsername) Then
                        Me.TargetEntitiesBySourceEntityId(pUser.Id) = lTargetUser
                        Return lTargetUser
                    End If
                Next lTargetUser
                Return Nothing
            End Function

            ''' <summary>Finds the corresponding group in the target workspace.</summary>
            Friend Function FindTargetUserGroup(ByVal pUserGroup As UserGroup) As UserGroup
                If Me.TargetEntitiesBySourceEntityId.ContainsKey(pUserGroup.Id) Then Return DirectCast(Me.TargetEntitiesBySourceEntityId(pUserGroup.Id), UserGroup)

                ' Groups match on Id or name only, and the search covers all groups in the
                ' repository.
                For Each lTargetUserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)()
                    If lTargetUserGroup.Id = pUserGroup.Id OrElse lTargetUserGroup.Name = pUserGroup.Name Then
                        Me.TargetEntitiesBySourceEntityId(pUserGroup.Id) = lTargetUserGroup
                        Return lTargetUserGroup
                    End If
                Next lTargetUserGroup
                Return Nothing
            End Function
#End Region

            ''' <summary>The policy to use.</summary>
            Friend ReadOnly Property Policy As PublisherPolicy

            ''' <summary>Gets or sets the target workspace.</summary>
            Friend Property TargetWorkspace As Workspace
                Get
                    Return m_TargetWorkspace
                End Get
                Private Set(ByVal value As Workspace)
                    m_TargetWorkspace = value
                End Set
            End Property

            ''' <summary>The collection of entities to publish.</summary>
            Friend ReadOnly Property EntitiesToPublish As EntityList(Of RootEntity)

            ''' <summary>Gets the target entity corresponding to each key as its phisical identifier.</summary>
            Friend ReadOnly Property TargetEntitiesBySourceEntityId As Dictionary(Of Guid, RootEntity)

            ''' <summary>The collection of entities already existing in the target repository.</summary>
            Friend ReadOnly Property ExistingEntities As EntityList(Of RootEntity)

            ''' <summary>The collection of entities required by published entities that do not exist in the target repository.</summary>
            Friend ReadOnly Property MissingReferences As EntityList(Of RootEntity)

            ''' <summary>The collection of entities required by targetworkspace entities that were removed because a source entity with the same name exists too.</summary>
            Friend ReadOnly Property RemovedReferences As EntityList(Of RootEntity)

        End Class

    End Class
End Namespace
