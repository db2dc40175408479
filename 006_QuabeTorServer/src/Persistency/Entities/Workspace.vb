' Stores a workspace's settings (name, notification e-mail switch, e-mail servers, stream filter
' and recipient list) as a persisted root entity. It also tracks a per-thread "current" workspace
' and offers query helpers for the entities that belong to this workspace. Every query helper
' funnels into GetEntities, which adds a Workspace-equals-this condition before calling the
' runtime repository. CreateCopy clones the workspace and its scoped entities in a fixed type
' order inside an exclusive write context. Each clone's references to already-copied originals are
' redirected to their copies, and everything is persisted in one batch.
Imports System.Linq
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  ''' <summary>
  ''' Validation requires a non-empty Name, and an EMailServer whenever SendNotificationEMails is
  ''' True; other properties are unchecked here.
  ''' </summary>
  Friend Class Workspace
    Inherits RootEntity
    Implements IHaveAName

#Region "Properties"

    Private _Name As String = String.Empty
    Private _SendNotificationEMails As Boolean = False
    Private _EMailServer As EMailServer = Nothing
    Private _DefaultEMailServer As EMailServer = Nothing
    Private _QlikSenseStreamFilter As String = String.Empty
    ''' <summary>
    ''' The recipient list is created once per instance and exposed only through a read-only
    ''' property, so callers change its contents rather than replace it.
    ''' </summary>
    Private _NotificationEMailRecipients As EntityList(Of UserContainer) = New EntityList(Of UserContainer)()

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property Name As String Implements IHaveAName.Name
      Get
        Return _Name
      End Get
      Set(ByVal pValue As String)
        _Name = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property SendNotificationEMails As Boolean
      Get
        Return _SendNotificationEMails
      End Get
      Set(ByVal pValue As Boolean)
        _SendNotificationEMails = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property EMailServer As EMailServer
      Get
        Return _EMailServer
      End Get
      Set(ByVal pValue As EMailServer)
        _EMailServer = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property DefaultEMailServer As EMailServer
      Get
        Return _DefaultEMailServer
      End Get
      Set(ByVal pValue As EMailServer)
        _DefaultEMailServer = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property QlikSenseStreamFilter As String
      Get
        Return _QlikSenseStreamFilter
      End Get
      Set(ByVal pValue As String)
        _QlikSenseStreamFilter = pValue
      End Set
    End Property

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property NotificationEMailRecipients As EntityList(Of UserContainer)
      Get
        Return _NotificationEMailRecipients
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Shared by every workspace instance and keyed by thread object; an entry lives until the same
    ''' thread sets Current to Nothing.
    ''' </summary>
    Private Shared _InstancesByThread As Collections.ConcurrentDictionary(Of System.Threading.Thread, Workspace) = New Collections.ConcurrentDictionary(Of System.Threading.Thread, Workspace)()
    Private Shared ReadOnly Property InstancesByThread As Collections.ConcurrentDictionary(Of System.Threading.Thread, Workspace)
      Get
        Return _InstancesByThread
      End Get
    End Property

    Friend Shared Property Current As Workspace
      Get
        ' The lookup begins at the calling thread because each thread can have its own current
        ' workspace.
        Dim vThread As System.Threading.Thread = System.Threading.Thread.CurrentThread
        Dim vInstance As Workspace = Nothing

        ' Walks up the parent chain until some thread has an entry. Example: worker C was started
        ' by B, which was started by A; only A set W as current, so C finds nothing, moves to B,
        ' finds nothing, then gets W from A. If GetParentThread yields Nothing before any match,
        ' the result is Nothing.
        Do
          If (InstancesByThread.TryGetValue(vThread, vInstance)) Then Return vInstance

          vThread = Server.Threading.ThreadSupporter.GetParentThread(vThread)
        Loop While vThread IsNot Nothing

        Return Nothing
      End Get
      Set(value As Workspace)
        ' The setter only ever touches the calling thread's entry. Clearing it lets later reads on
        ' this thread fall back to a parent thread's workspace instead of stopping at this thread.
        If (value Is Nothing) Then
          InstancesByThread.Remove(System.Threading.Thread.CurrentThread)
        Else
          InstancesByThread(System.Threading.Thread.CurrentThread) = value
        End If
      End Set
    End Property

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' In Visual Basic, comparing a string with = treats Nothing as equal to String.Empty, so a
      ' Nothing name is reported too; a name of spaces passes.
      If (Name = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
      ' Notifications cannot be sent without a server. DefaultEMailServer does not satisfy this
      ' check.
      If SendNotificationEMails AndAlso EMailServer Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(EMailServer)))
    End Sub

    Friend Overrides Function GetCaption() As Localization.LocalizableString
      ' The caption combines the localized phrase for the runtime type with the workspace name.
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType()), Name)
    End Function

    ''' <summary>
    ''' Every typed query below ends here, so results are always limited to entities whose Workspace
    ''' is this instance. With no conditions passed, all entities of T in this workspace are
    ''' returned.
    ''' </summary>
    Private Function GetEntities(Of T As WorkspaceEntity)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Dim vConditions As List(Of EntityQueryCondition) = New Generic.List(Of EntityQueryCondition)()

      vConditions.Add(New EntityPropertyQueryCondition(NameOf(WorkspaceEntity.Workspace), EntityPropertyQueryOperator.Equals, Me))
      ' The caller's conditions follow the workspace condition and are passed to the repository in
      ' that order.
      vConditions.AddRange(pConditions)

      Return Server.Runtime.RuntimeContext.Repository.QueryEntities(Of T)(vConditions.ToArray())
    End Function

    Friend Function GetAuthorizations(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Authorization)
      Return GetEntities(Of Authorization)(pConditions)
    End Function

    Friend Function GetConnections(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Connection)
      ' Non-generic overloads query by the base type, so results can include any subtype stored
      ' for it.
      Return GetConnections(Of Connection)(pConditions)
    End Function

    Friend Function GetConnections(Of T As Connection)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Function GetDatasource(ByVal pId As Guid) As Datasource
      ' Because GetEntities also filters on this workspace, an Id belonging to another workspace
      ' yields Nothing, as does an unknown Id.
      Return GetDatasources(New EntityPropertyQueryCondition(NameOf(Id), EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault()
    End Function

    Friend Function GetDatasources(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Datasource)
      Return GetDatasources(Of Datasource)(pConditions)
    End Function

    Friend Function GetDatasources(Of T As Datasource)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Function GetDatasourceCaches(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of DatasourceCache)
      Return GetEntities(Of DatasourceCache)(pConditions)
    End Function

    Friend Function GetReport(ByVal pId As Guid) As Report
      Return GetReports(New EntityPropertyQueryCondition(NameOf(Id), EntityPropertyQueryOperator.Equals, pId)).FirstOrDefault()
    End Function

    Friend Function GetReports(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Report)
      Return GetReports(Of Report)(pConditions)
    End Function

    Friend Function GetReports(Of T As Report)(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of T)
      Return GetEntities(Of T)(pConditions)
    End Function

    Friend Function GetTasks(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Task)
      Return GetEntities(Of Task)(pConditions)
    End Function

    Friend Function GetAlerts(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Alert)
      Return GetEntities(Of Alert)(pConditions)
    End Function

    Friend Function GetSubscriptions(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of Subscription)
      Return GetEntities(Of Subscription)(pConditions)
    End Function

    Friend Function GetValueTables(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of ValueTable)
      Return GetEntities(Of ValueTable)(pConditions)
    End Function

    Friend Function GetReportDocuments(ByVal ParamArray pConditions() As EntityQueryCondition) As EntityList(Of ReportDocument)
      Return GetEntities(Of ReportDocument)(pConditions)
    End Function

    ''' <summary>
    ''' Copies this workspace under the name pName, together with its datasources, caches, reports,
    ''' tasks, alerts, subscriptions, authorizations and value tables.
    ''' </summary>
    Friend Sub CreateCopy(ByVal pName As String)
      Dim vWorkspace As Workspace = Nothing
      Dim vDatasource As Datasource = Nothing
      Dim vDatasourceCache As DatasourceCache = Nothing
      Dim vReport As Report = Nothing
      Dim vTask As Task = Nothing
      Dim vAlert As Alert = Nothing
      Dim vSubscription As Subscription = Nothing
      Dim vAuthorization As Authorization = Nothing
      Dim vValueTable As ValueTable = Nothing
      ' Maps each original entity to its copy so that later copies can redirect their references;
      ' the workspace itself is not entered and is assigned directly instead.
      Dim vOldNewEntities As Generic.Dictionary(Of Entity, Entity) = New Generic.Dictionary(Of Entity, Entity)()
      Dim vOperations As Generic.List(Of Persistency.Repository.RepositoryOperation) = New Generic.List(Of Persistency.Repository.RepositoryOperation)()

      ' The exclusive write context stays open for the reads and the final batch, so all entity
      ' lists are read inside it.
      Using (Server.Runtime.RuntimeContext.Repository.CreateExclusiveWriteContext())
        vWorkspace = GetCopy()
        vWorkspace.Name = pName
        ' Operations are only collected here; nothing reaches the repository until Batch, and the
        ' workspace operation comes first.
        vOperations.Add(New Repository.PersistRepositoryOperation(vWorkspace))

        ' Datasources are copied first and need no remapping, since the map is still empty at this
        ' point.
        For Each vOldDatasource In GetDatasources()
          vDatasource = vOldDatasource.GetCopy()
          vDatasource.Workspace = vWorkspace
          vOperations.Add(New Repository.PersistRepositoryOperation(vDatasource))

          ' Dictionary.Add throws if the same original appears twice across the queries.
          vOldNewEntities.Add(vOldDatasource, vDatasource)
        Next

        For Each vOldDatasourceCache In GetDatasourceCaches()
          vDatasourceCache = vOldDatasourceCache.GetCopy()
          vDatasourceCache.Workspace = vWorkspace

          ' Each copy is checked against every pair collected so far, so the work grows with the
          ' number of entities already copied.
          For Each vOldNewEntity In vOldNewEntities
            vDatasourceCache.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vDatasourceCache))

          vOldNewEntities.Add(vOldDatasourceCache, vDatasourceCache)
        Next

        ' Loop order decides which references get remapped. For example, a report pointing at
        ' datasource D ends up pointing at D's copy because datasources were copied earlier. A
        ' datasource cache pointing at a report keeps the original report, because reports are
        ' copied later.
        For Each vOldReport In GetReports()
          vReport = vOldReport.GetCopy()
          vReport.Workspace = vWorkspace

          ' Within one loop, only entries added earlier are seen: report 2 referencing report 1
          ' gets the copy, but report 1 referencing report 2 keeps the original.
          For Each vOldNewEntity In vOldNewEntities
            vReport.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vReport))

          vOldNewEntities.Add(vOldReport, vReport)
        Next

        ' Tasks can be remapped to copied datasources, caches and reports.
        For Each vOldTask In GetTasks()
          vTask = vOldTask.GetCopy()
          vTask.Workspace = vWorkspace

          For Each vOldNewEntity In vOldNewEntities
            vTask.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vTask))

          vOldNewEntities.Add(vOldTask, vTask)
        Next

        ' Alerts see every earlier type plus tasks.
        For Each vOldAlert In GetAlerts()
          vAlert = vOldAlert.GetCopy()
          vAlert.Workspace = vWorkspace

          For Each vOldNewEntity In vOldNewEntities
            vAlert.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vAlert))

          vOldNewEntities.Add(vOldAlert, vAlert)
        Next

        ' Subscriptions come after alerts, so references to alerts are redirected.
        For Each vOldSubscription In GetSubscriptions()
          vSubscription = vOldSubscription.GetCopy()
          vSubscription.Workspace = vWorkspace

          For Each vOldNewEntity In vOldNewEntities
            vSubscription.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vSubscription))

          vOldNewEntities.Add(vOldSubscription, vSubscription)
        Next

        ' Authorizations are copied after all content types, so they can follow references to any
        ' of them.
        For Each vOldAuthorization In GetAuthorizations()
          vAuthorization = vOldAuthorization.GetCopy()
          vAuthorization.Workspace = vWorkspace

          For Each vOldNewEntity In vOldNewEntities
            vAuthorization.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vAuthorization))

          vOldNewEntities.Add(vOldAuthorization, vAuthorization)
        Next

        ' Value tables are last, so every other copied type is available for remapping, but
        ' nothing else can be redirected to a copied value table.
        For Each vOldValueTable In GetValueTables()
          vValueTable = vOldValueTable.GetCopy()
          vValueTable.Workspace = vWorkspace

          For Each vOldNewEntity In vOldNewEntities
            vValueTable.ReplaceReferences(vOldNewEntity.Key, vOldNewEntity.Value)
          Next

          vOperations.Add(New Repository.PersistRepositoryOperation(vValueTable))

          vOldNewEntities.Add(vOldValueTable, vValueTable)
        Next

        ' All collected operations go to the repository in one call, in the order they were added,
        ' while the exclusive context is still held.
        Server.Runtime.RuntimeContext.Repository.Batch(vOperations.ToArray())
      End Using
    End Sub

  End Class
End Namespace
