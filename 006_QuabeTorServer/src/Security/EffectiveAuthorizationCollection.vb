' Turns the stored authorization records into per-user lookup tables of effective permissions, and
' answers permission queries against those tables. Rebuild loads users, authorizations,
' workspaces, datasources, reports and tasks from the repository. It grants every listed
' permission on every entity to administrator and API users. It then expands each stored
' authorization into entries for the non-administrator, non-API users it names. All four tables
' are keyed by user Id and then by target entity Id, and each target holds one merged entry whose
' permissions are added to as grants arrive. The query methods read the tables only, so their
' answers reflect the repository as it stood at the last Rebuild.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Threading
Imports QuabeTor.Server.Data

Namespace Security
    ''' <summary>
    ''' Rebuild and most readers run inside a Using scope on CreateLock, which comes from Lockable.
    ''' The Has/Get overloads that take a workspace call the locking overloads first, and then
    ''' filter or test the returned copies outside that scope.
    ''' </summary>
    Class EffectiveAuthorizationCollection
        Inherits Lockable

#Region "Dictionaries"

        ''' <summary>
        ''' Outer key is a user Id, inner key is a workspace Id. Each value is the single merged
        ''' EffectiveWorkspaceAuthorization for that user and workspace.
        ''' </summary>
        Private _WorkspaceAuthorizations As New Dictionary(Of Guid, Dictionary(Of Guid, EffectiveWorkspaceAuthorization))
        ''' <summary>
        ''' Returns the live dictionary, not a copy, so code reading it directly is outside any
        ''' CreateLock scope that the methods of this class open.
        ''' </summary>
        Friend ReadOnly Property WorkspaceAuthorizations As Dictionary(Of Guid, Dictionary(Of Guid, EffectiveWorkspaceAuthorization))
            Get
                Return _WorkspaceAuthorizations
            End Get
        End Property

        ''' <summary>
        ''' Outer key is a user Id, inner key is a datasource Id, with one merged entry per pair.
        ''' </summary>
        Private _DatasourceAuthorizations As New Dictionary(Of Guid, Dictionary(Of Guid, EffectiveDatasourceAuthorization))
        Friend ReadOnly Property DatasourceAuthorizations As Dictionary(Of Guid, Dictionary(Of Guid, EffectiveDatasourceAuthorization))
            Get
                Return _DatasourceAuthorizations
            End Get
        End Property

        ''' <summary>
        ''' Outer key is a user Id, inner key is a report Id, with one merged entry per pair.
        ''' </summary>
        Private _ReportAuthorizations As New Dictionary(Of Guid, Dictionary(Of Guid, EffectiveReportAuthorization))
        Friend ReadOnly Property ReportAuthorizations As Dictionary(Of Guid, Dictionary(Of Guid, EffectiveReportAuthorization))
            Get
                Return _ReportAuthorizations
            End Get
        End Property

        ''' <summary>
        ''' Outer key is a user Id, inner key is a task Id, with one merged entry per pair.
        ''' </summary>
        Private _TaskAuthorizations As New Dictionary(Of Guid, Dictionary(Of Guid, EffectiveTaskAuthorization))
        Friend ReadOnly Property TaskAuthorizations As Dictionary(Of Guid, Dictionary(Of Guid, EffectiveTaskAuthorization))
            Get
                Return _TaskAuthorizations
            End Get
        End Property

#End Region

#Region "Build"

        ''' <summary>
        ''' Rebuilds all four tables from scratch inside one CreateLock scope, so readers using the
        ''' same lock never see them half filled. There are two passes. Administrator and API users
        ''' first receive every permission on every loaded entity. Then each stored Authorization is
        ''' expanded for the users of its UserContainer. Entities added to the repository later are
        ''' only covered after Rebuild runs again.
        ''' </summary>
        Friend Sub Rebuild()
            Using CreateLock()

                ' With no repository, the method returns before the Clear calls, so the tables
                ' keep whatever the previous Rebuild put there.
                If RuntimeContext.Repository Is Nothing Then
                    Exit Sub
                End If

                'reset dictionaries
                WorkspaceAuthorizations.Clear()
                DatasourceAuthorizations.Clear()
                ReportAuthorizations.Clear()
                TaskAuthorizations.Clear()

                'query data
                Dim Users As EntityList(Of User) = RuntimeContext.Repository.QueryEntities(Of User)()
                'On a Saas instance add Admin user
                If RuntimeContext.InstanceConfiguration.Edition = Edition.Saas Then
                    'Add Admin user too
                    Users.Add(EditionSupporter.CreateSaasEditionAdminUser())
                End If
                ' Every entity type is loaded once here. The per-workspace expansions below filter
                ' these in-memory lists through QueryEntities instead of going back to the
                ' repository.
                Dim Authorizations As EntityList(Of Authorization) = RuntimeContext.Repository.QueryEntities(Of Authorization)()
                Dim Workspaces As EntityList(Of Workspace) = RuntimeContext.Repository.QueryEntities(Of Workspace)()

                ' Administrators get only these five workspace-level permissions on the workspace
                ' table. The other workspace permissions are expressed through the datasource,
                ' report and task tables, which administrators receive in full below.
                Dim WorkspacePermissions As New List(Of WorkspaceAuthorization.WorkspacePermission)
                WorkspacePermissions.Add(WorkspaceAuthorization.WorkspacePermission.ManageContent)
                WorkspacePermissions.Add(WorkspaceAuthorization.WorkspacePermission.ViewLibrary)
                WorkspacePermissions.Add(WorkspaceAuthorization.WorkspacePermission.SpecifyCustomSenderAndReplyToEMailAddresses)
                WorkspacePermissions.Add(WorkspaceAuthorization.WorkspacePermission.ManageDatasources)
                WorkspacePermissions.Add(WorkspaceAuthorization.WorkspacePermission.ManageConnections)
                Dim Datasources As EntityList(Of Datasource) = RuntimeContext.Repository.QueryEntities(Of Datasource)()
                Dim DatasourcePermissions As New List(Of DatasourceAuthorization.DatasourcePermission)
                ' Enum.GetValues takes every defined DatasourcePermission, so a value added to
                ' that enum is granted to administrators without changing this method. The same
                ' holds for the report and task lists below.
                DatasourcePermissions.AddRange(System.Enum.GetValues(GetType(DatasourceAuthorization.DatasourcePermission)))
                Dim Reports As EntityList(Of Report) = RuntimeContext.Repository.QueryEntities(Of Report)()
                Dim ReportPermissions As New List(Of ReportAuthorization.ReportPermission)
                ReportPermissions.AddRange(System.Enum.GetValues(GetType(ReportAuthorization.ReportPermission)))
                Dim Tasks As EntityList(Of QuabeTor.Server.Persistency.Entities.Task) = RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.Task)()
                Dim TaskPermissions As New List(Of TaskAuthorization.TaskPermission)
                TaskPermissions.AddRange(System.Enum.GetValues(GetType(TaskAuthorization.TaskPermission)))

                'admin and api users are granted all permissions
                For Each User As User In Users
                    ' Both user types are treated alike. Any other type gets nothing in this pass
                    ' and depends solely on explicit authorizations.
                    If User.Type = UserType.Administrator OrElse User.Type = UserType.ApiUser Then
                        'workspace authorizations for admin users
                        For Each Workspace As Workspace In Workspaces
                            For Each Permission As WorkspaceAuthorization.WorkspacePermission In WorkspacePermissions
                                ' One entry is registered per permission. The first call for a
                                ' user and workspace stores the entry, and the later calls for the
                                ' same pair merge their permissions into it. For 3 workspaces this
                                ' makes 15 register calls but leaves 3 stored entries for the
                                ' user.
                                RegisterWorkspaceAuthorization(New EffectiveWorkspaceAuthorization(User, Workspace, Permission))
                            Next
                        Next
                        'datasource authorizations for admin users
                        For Each Datasource As Datasource In Datasources
                            For Each Permission As DatasourceAuthorization.DatasourcePermission In DatasourcePermissions
                                RegisterDatasourceAuthorization(New EffectiveDatasourceAuthorization(User, Datasource, Permission))
                            Next
                        Next
                        'report authorizations for admin users
                        For Each Report As Report In Reports
                            For Each Permission As ReportAuthorization.ReportPermission In ReportPermissions
                                RegisterReportAuthorization(New EffectiveReportAuthorization(User, Report, Permission))
                            Next
                        Next
                        'task authorizations for admin users
                        For Each Task As QuabeTor.Server.Persistency.Entities.Task In Tasks
                            For Each Permission As TaskAuthorization.TaskPermission In TaskPermissions
                                RegisterTaskAuthorization(New EffectiveTaskAuthorization(User, Task, Permission))
                            Next
                        Next
                    End If
                Next

                'analyze registered authorizations
                For Each Authorization As Authorization In Authorizations
                    ' The runtime type is compared for exact identity. A subclass of one of the
                    ' four authorization types matches no branch, and its record contributes
                    ' nothing.
                    Dim type As Type = Authorization.GetType()

                    If (type Is GetType(WorkspaceAuthorization)) Then

                        Dim WorkspaceAuthorization As WorkspaceAuthorization = Authorization.CastAs(Of WorkspaceAuthorization)()
                        For Each Permission As WorkspaceAuthorization.WorkspacePermission In WorkspaceAuthorization.Permissions
                            Select Case Permission
                                ' These five workspace permissions map one-to-one onto the
                                ' workspace table. The remaining cases translate a workspace
                                ' permission into permissions on the entities that belong to that
                                ' workspace.
                                Case WorkspaceAuthorization.WorkspacePermission.ManageContent,
                                   WorkspaceAuthorization.WorkspacePermission.ViewLibrary,
                                   WorkspaceAuthorization.WorkspacePermission.SpecifyCustomSenderAndReplyToEMailAddresses,
                                   WorkspaceAuthorization.WorkspacePermission.ManageDatasources,
                                   WorkspaceAuthorization.WorkspacePermission.ManageConnections
                                    'grant workspace authorization for all workspace users
                                    For Each User As User In Authorization.UserContainer.GetUsers()
                                        ' Administrator and API users are skipped here and in
                                        ' every branch below. Their entries come only from the
                                        ' first pass.
                                        If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                            RegisterWorkspaceAuthorization(New EffectiveWorkspaceAuthorization(User, WorkspaceAuthorization.Workspace, Permission))
                                        End If
                                    Next

                                ' ExecuteTasks is not stored in the workspace table. Instead, each
                                ' task whose Workspace equals the authorization's workspace gets
                                ' TaskPermission.Execute. For example, a workspace with 4 tasks
                                ' and a container of 2 ordinary users yields 8 register calls.
                                Case WorkspaceAuthorization.WorkspacePermission.ExecuteTasks
                                    'grant task authorizations for all workspace tasks and workspace users
                                    For Each Task As QuabeTor.Server.Persistency.Entities.Task In Tasks.QueryEntities(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals,
                                                                                                                  WorkspaceAuthorization.Workspace))
                                        For Each User As User In Authorization.UserContainer.GetUsers()
                                            If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                                RegisterTaskAuthorization(New EffectiveTaskAuthorization(User, Task, TaskAuthorization.TaskPermission.Execute))
                                            End If
                                        Next
                                    Next

                                ' UseAlerting becomes DatasourcePermission.UseAlerting on each
                                ' datasource whose Workspace equals the authorization's workspace.
                                ' A workspace with no datasources therefore grants nothing.
                                Case WorkspaceAuthorization.WorkspacePermission.UseAlerting
                                    'grant datasource authorizations for all workspace datasources and workspace users
                                    For Each Datasource As Datasource In Datasources.QueryEntities(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals,
                                                                                                                                    WorkspaceAuthorization.Workspace))
                                        For Each User As User In Authorization.UserContainer.GetUsers()
                                            If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                                RegisterDatasourceAuthorization(New EffectiveDatasourceAuthorization(User, Datasource, DatasourceAuthorization.DatasourcePermission.UseAlerting))
                                            End If
                                        Next
                                    Next

                                ' RequestReportDocumentsFromReports becomes
                                ' ReportPermission.Request on each report in the authorized
                                ' workspace.
                                Case WorkspaceAuthorization.WorkspacePermission.RequestReportDocumentsFromReports
                                    'grant report authorizations for all workspace reports and workspace users
                                    For Each Report As Report In Reports.QueryEntities(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals,
                                                                                                                        WorkspaceAuthorization.Workspace))
                                        For Each User As User In Authorization.UserContainer.GetUsers()
                                            If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                                RegisterReportAuthorization(New EffectiveReportAuthorization(User, Report, ReportAuthorization.ReportPermission.Request))
                                            End If
                                        Next
                                    Next

                                ' RequestReportDocumentsFromDatasourceObjects becomes
                                ' DatasourcePermission.RequestDatasourceObject on each datasource
                                ' in the authorized workspace.
                                Case WorkspaceAuthorization.WorkspacePermission.RequestReportDocumentsFromDatasourceObjects
                                    'grant datasource authorizations for all workspace datasources and workspace users
                                    For Each Datasource As Datasource In Datasources.QueryEntities(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals,
                                                                                                                                    WorkspaceAuthorization.Workspace))
                                        For Each User As User In Authorization.UserContainer.GetUsers()
                                            If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                                RegisterDatasourceAuthorization(New EffectiveDatasourceAuthorization(User, Datasource, DatasourceAuthorization.DatasourcePermission.RequestDatasourceObject))
                                            End If
                                        Next
                                    Next

                                ' SubscribeToReports becomes ReportPermission.Subscribe on each
                                ' report in the authorized workspace. A workspace permission that
                                ' matches none of these cases adds nothing.
                                Case WorkspaceAuthorization.WorkspacePermission.SubscribeToReports
                                    'grant report authorizations for all workspace reports and workspace users
                                    For Each Report As Report In Reports.QueryEntities(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals,
                                                                                                                        WorkspaceAuthorization.Workspace))
                                        For Each User As User In Authorization.UserContainer.GetUsers()
                                            If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                                RegisterReportAuthorization(New EffectiveReportAuthorization(User, Report, ReportAuthorization.ReportPermission.Subscribe))
                                            End If
                                        Next
                                    Next
                            End Select
                        Next

                    ElseIf (type Is GetType(DatasourceAuthorization)) Then

                        ' A datasource authorization targets one datasource and is copied
                        ' permission by permission for each ordinary user of its container.
                        ' Repeats from several authorizations are merged by the register method.
                        Dim DatasourceAuthorization As DatasourceAuthorization = Authorization.CastAs(Of DatasourceAuthorization)()
                        For Each Permission As DatasourceAuthorization.DatasourcePermission In DatasourceAuthorization.Permissions
                            'grant datasource authorization for all users of the authorization
                            For Each User As User In Authorization.UserContainer.GetUsers()
                                If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                    RegisterDatasourceAuthorization(New EffectiveDatasourceAuthorization(User, DatasourceAuthorization.Datasource, Permission))
                                End If
                            Next
                        Next

                    ElseIf (type Is GetType(ReportAuthorization)) Then

                        ' A report authorization is copied permission by permission onto its one
                        ' report for each ordinary user of its container.
                        Dim ReportAuthorization As ReportAuthorization = Authorization.CastAs(Of ReportAuthorization)()
                        For Each Permission As ReportAuthorization.ReportPermission In ReportAuthorization.Permissions
                            'grant report authorization for all users of the authorization
                            For Each User As User In Authorization.UserContainer.GetUsers()
                                If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                    RegisterReportAuthorization(New EffectiveReportAuthorization(User, ReportAuthorization.Report, Permission))
                                End If
                            Next
                        Next

                    ElseIf (type Is GetType(TaskAuthorization)) Then

                        ' A task authorization is copied permission by permission onto its one
                        ' task for each ordinary user of its container.
                        Dim TaskAuthorization As TaskAuthorization = Authorization.CastAs(Of TaskAuthorization)()
                        For Each Permission As TaskAuthorization.TaskPermission In TaskAuthorization.Permissions
                            'grant task authorization for all users of the authorization
                            For Each User As User In Authorization.UserContainer.GetUsers()
                                If User.Type <> UserType.Administrator AndAlso User.Type <> UserType.ApiUser Then
                                    RegisterTaskAuthorization(New EffectiveTaskAuthorization(User, TaskAuthorization.Task, Permission))
                                End If
                            Next
                        Next

                    End If
                Next

            End Using
        End Sub


        ''' <summary>
        ''' Adds the argument as the stored entry when the user has none for that workspace.
        ''' Otherwise it copies only the permissions missing from the stored entry and discards the
        ''' argument. For example, a stored entry granting ManageContent merged with one carrying
        ''' ManageContent and ViewLibrary ends with both, and ManageContent is not duplicated. Must
        ''' run under the lock held by Rebuild, since it mutates the shared tables.
        ''' </summary>
        Private Sub RegisterWorkspaceAuthorization(pAuthorization As EffectiveWorkspaceAuthorization)

            ' Creates the user's inner dictionary on first use, so the lookup on the next line
            ' cannot miss.
            If Not WorkspaceAuthorizations.ContainsKey(pAuthorization.User.Id) Then
                WorkspaceAuthorizations.Add(pAuthorization.User.Id, New Dictionary(Of Guid, EffectiveWorkspaceAuthorization))
            End If
            With WorkspaceAuthorizations(pAuthorization.User.Id)

                ' The first registration for a user and workspace is stored as-is, and later
                ' merges mutate that same instance.
                If Not .ContainsKey(pAuthorization.Workspace.Id) Then
                    .Add(pAuthorization.Workspace.Id, pAuthorization)
                Else
                    ' Merging into the stored instance keeps exactly one entry per user and
                    ' workspace, which the readers rely on when they enumerate Values.
                    With .Item(pAuthorization.Workspace.Id)

                        For Each Permission As WorkspaceAuthorization.WorkspacePermission In pAuthorization.Permissions
                            If Not .Permissions.Contains(Permission) Then
                                .Permissions.Add(Permission)
                            End If
                        Next

                    End With
                End If

            End With

        End Sub

        ''' <summary>
        ''' Same create-or-merge rule as for workspaces, keyed by user Id and then datasource Id.
        ''' </summary>
        Private Sub RegisterDatasourceAuthorization(pAuthorization As EffectiveDatasourceAuthorization)

            If Not DatasourceAuthorizations.ContainsKey(pAuthorization.User.Id) Then
                DatasourceAuthorizations.Add(pAuthorization.User.Id, New Dictionary(Of Guid, EffectiveDatasourceAuthorization))
            End If
            With DatasourceAuthorizations(pAuthorization.User.Id)

                If Not .ContainsKey(pAuthorization.Datasource.Id) Then
                    .Add(pAuthorization.Datasource.Id, pAuthorization)
                Else
                    With .Item(pAuthorization.Datasource.Id)

                        For Each Permission As DatasourceAuthorization.DatasourcePermission In pAuthorization.Permissions
                            If Not .Permissions.Contains(Permission) Then
                                .Permissions.Add(Permission)
                            End If
                        Next

                    End With
                End If

            End With

        End Sub

        ''' <summary>
        ''' Same create-or-merge rule, keyed by user Id and then report Id.
        ''' </summary>
        Private Sub RegisterReportAuthorization(pAuthorization As EffectiveReportAuthorization)

            If Not ReportAuthorizations.ContainsKey(pAuthorization.User.Id) Then
                ReportAuthorizations.Add(pAuthorization.User.Id, New Dictionary(Of Guid, EffectiveReportAuthorization))
            End If
            With ReportAuthorizations(pAuthorization.User.Id)

                If Not .ContainsKey(pAuthorization.Report.Id) Then
                    .Add(pAuthorization.Report.Id, pAuthorization)
                Else
                    With .Item(pAuthorization.Report.Id)

                        For Each Permission As ReportAuthorization.ReportPermission In pAuthorization.Permissions
                            If Not .Permissions.Contains(Permission) Then
                                .Permissions.Add(Permission)
                            End If
                        Next

                    End With
                End If

            End With

        End Sub

        ''' <summary>
        ''' Same create-or-merge rule, keyed by user Id and then task Id.
        ''' </summary>
        Private Sub RegisterTaskAuthorization(pAuthorization As EffectiveTaskAuthorization)

            If Not TaskAuthorizations.ContainsKey(pAuthorization.User.Id) Then
                TaskAuthorizations.Add(pAuthorization.User.Id, New Dictionary(Of Guid, EffectiveTaskAuthorization))
            End If
            With TaskAuthorizations(pAuthorization.User.Id)

                If Not .ContainsKey(pAuthorization.Task.Id) Then
                    .Add(pAuthorization.Task.Id, pAuthorization)
                Else
                    With .Item(pAuthorization.Task.Id)

                        For Each Permission As TaskAuthorization.TaskPermission In pAuthorization.Permissions
                            If Not .Permissions.Contains(Permission) Then
                                .Permissions.Add(Permission)
                            End If
                        Next

                    End With
                End If

            End With

        End Sub

#End Region

#Region "Workspaces"

        ''' <summary>
        ''' Lists the workspaces where the user's workspace-table entry grants the given permission.
        ''' Grants that exist only on datasources, reports or tasks are not considered. An unknown
        ''' user yields an empty list.
        ''' </summary>
        Friend Function GetWorkspaces(pUser As User, pPermission As WorkspaceAuthorization.WorkspacePermission) As EntityList(Of Workspace)

            Dim Workspaces As New EntityList(Of Workspace)

            Using CreateLock()

                If WorkspaceAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveWorkspaceAuthorization) In WorkspaceAuthorizations(pUser.Id)
                        ' The Contains check keeps the result free of duplicates, although the
                        ' inner dictionary already holds one entry per workspace Id.
                        If KeyValuePair.Value.GrantsPermission(pPermission) AndAlso Not Workspaces.Contains(KeyValuePair.Value.Workspace) Then
                            Workspaces.Add(KeyValuePair.Value.Workspace)
                        End If
                    Next
                End If

            End Using

            Return Workspaces

        End Function

        ''' <summary>
        ''' Returns the union of workspaces reached through any of the four tables. A workspace is
        ''' included when any entry of that kind grants any permission in the matching array. For
        ''' example, a user holding only Subscribe on one report in workspace W, queried with
        ''' pReportPermissions containing Subscribe, gets W even without a workspace-table entry. An
        ''' empty array makes its table contribute nothing.
        ''' </summary>
        Friend Function GetWorkspaces(pUser As User, pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission(), pReportPermissions As ReportAuthorization.ReportPermission(), pTaskPermissions As TaskAuthorization.TaskPermission(),
                                      pWorkspacePermissions As WorkspaceAuthorization.WorkspacePermission()) As EntityList(Of Workspace)

            Dim Workspaces As New EntityList(Of Workspace)

            Using CreateLock()

                If DatasourceAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveDatasourceAuthorization) In DatasourceAuthorizations(pUser.Id)
                        For Each Permission As DatasourceAuthorization.DatasourcePermission In pDatasourcePermissions
                            ' Membership is tested by the owning workspace's Id, so a workspace
                            ' reached through several datasources, reports or tasks is added once.
                            If KeyValuePair.Value.GrantsPermission(Permission) AndAlso Not Workspaces.Contains(KeyValuePair.Value.Datasource.Workspace.Id) Then
                                Workspaces.Add(KeyValuePair.Value.Datasource.Workspace)
                            End If
                        Next
                    Next
                End If

                If ReportAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveReportAuthorization) In ReportAuthorizations(pUser.Id)
                        For Each Permission As ReportAuthorization.ReportPermission In pReportPermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) AndAlso Not Workspaces.Contains(KeyValuePair.Value.Report.Workspace.Id) Then
                                Workspaces.Add(KeyValuePair.Value.Report.Workspace)
                            End If
                        Next
                    Next
                End If

                If TaskAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveTaskAuthorization) In TaskAuthorizations(pUser.Id)
                        For Each Permission As TaskAuthorization.TaskPermission In pTaskPermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) AndAlso Not Workspaces.Contains(KeyValuePair.Value.Task.Workspace.Id) Then
                                Workspaces.Add(KeyValuePair.Value.Task.Workspace)
                            End If
                        Next
                    Next
                End If

                ' The workspace table is checked last. The same Id test still prevents a workspace
                ' found through an entity from being added twice.
                If WorkspaceAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveWorkspaceAuthorization) In WorkspaceAuthorizations(pUser.Id)
                        For Each Permission As WorkspaceAuthorization.WorkspacePermission In pWorkspacePermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) AndAlso Not Workspaces.Contains(KeyValuePair.Value.Workspace.Id) Then
                                Workspaces.Add(KeyValuePair.Value.Workspace)
                            End If
                        Next
                    Next
                End If

            End Using

            Return Workspaces

        End Function

#End Region

#Region "Workspace-Authorization"

        ''' <summary>
        ''' True when any workspace entry of the user grants the permission, in any workspace. It
        ''' stops at the first match.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, pPermission As WorkspaceAuthorization.WorkspacePermission) As Boolean

            Using CreateLock()

                If WorkspaceAuthorizations.ContainsKey(pUser.Id) Then
                    For Each Authorization As EffectiveWorkspaceAuthorization In WorkspaceAuthorizations(pUser.Id).Values
                        If Authorization.GrantsPermission(pPermission) Then
                            Return True
                        End If
                    Next
                End If

                Return False

            End Using

        End Function

        ''' <summary>
        ''' Despite its name, this overload checks only the datasource table. It is true when any
        ''' datasource of the user, in any workspace, grants any of the listed permissions. Called
        ''' with no permissions, it returns False.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, ParamArray pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission()) As Boolean

            Using CreateLock()

                If DatasourceAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveDatasourceAuthorization) In DatasourceAuthorizations(pUser.Id)
                        For Each Permission As DatasourceAuthorization.DatasourcePermission In pDatasourcePermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) Then
                                Return True
                            End If
                        Next
                    Next
                End If

                Return False

            End Using

        End Function

        ''' <summary>
        ''' Checks only the report table: true when any report of the user, in any workspace, grants
        ''' any of the listed permissions. An empty list gives False.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, ParamArray pReportPermissions As ReportAuthorization.ReportPermission()) As Boolean

            Using CreateLock()

                If ReportAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveReportAuthorization) In ReportAuthorizations(pUser.Id)
                        For Each Permission As ReportAuthorization.ReportPermission In pReportPermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) Then
                                Return True
                            End If
                        Next
                    Next
                End If

                Return False

            End Using

        End Function

        ''' <summary>
        ''' Checks only the task table: true when any task of the user, in any workspace, grants any
        ''' of the listed permissions. An empty list gives False.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, ParamArray pTaskPermissions As TaskAuthorization.TaskPermission()) As Boolean

            Using CreateLock()

                If TaskAuthorizations.ContainsKey(pUser.Id) Then
                    For Each KeyValuePair As KeyValuePair(Of Guid, EffectiveTaskAuthorization) In TaskAuthorizations(pUser.Id)
                        For Each Permission As TaskAuthorization.TaskPermission In pTaskPermissions
                            If KeyValuePair.Value.GrantsPermission(Permission) Then
                                Return True
                            End If
                        Next
                    Next
                End If

                Return False

            End Using

        End Function

        ''' <summary>
        ''' Returns True as soon as the datasource, report or task check succeeds, tried in that
        ''' order. The workspace table is not consulted.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission(), pReportPermissions As ReportAuthorization.ReportPermission(), pTaskPermissions As TaskAuthorization.TaskPermission()) As Boolean

            Using CreateLock()

                ' Each inner overload opens its own CreateLock scope inside the one opened here.
                If HasWorkspaceAuthorization(pUser, pDatasourcePermissions) Then
                    Return True
                End If

                If HasWorkspaceAuthorization(pUser, pReportPermissions) Then
                    Return True
                End If

                If HasWorkspaceAuthorization(pUser, pTaskPermissions) Then
                    Return True
                End If

                Return False

            End Using

        End Function

#End Region

#Region "Workspace-Authorization"

        ''' <summary>
        ''' Returns the stored merged entry itself, not a copy, or Nothing when the user has no
        ''' entry for that workspace.
        ''' </summary>
        Friend Function GetWorkspaceAuthorization(pUser As User, pWorkspace As Workspace) As EffectiveWorkspaceAuthorization

            Using CreateLock()

                If WorkspaceAuthorizations.ContainsKey(pUser.Id) AndAlso WorkspaceAuthorizations(pUser.Id).ContainsKey(pWorkspace.Id) Then
                    ' Both ContainsKey tests pass before this indexer runs, so it cannot throw
                    ' KeyNotFoundException.
                    Return WorkspaceAuthorizations(pUser.Id).Item(pWorkspace.Id)
                End If
                Return Nothing

            End Using

        End Function

        ''' <summary>
        ''' True when the user's entry for this workspace grants at least one of the listed
        ''' permissions. A missing entry or an empty list gives False.
        ''' </summary>
        Friend Function HasWorkspaceAuthorization(pUser As User, pWorkspace As Workspace, ParamArray pPermissions As WorkspaceAuthorization.WorkspacePermission()) As Boolean

            ' The lock is released when GetWorkspaceAuthorization returns, so GrantsPermission
            ' below runs on the returned entry outside it.
            Dim Authorization As EffectiveWorkspaceAuthorization = GetWorkspaceAuthorization(pUser, pWorkspace)

            If Authorization Is Nothing Then
                Return False
            End If

            For Each Permission As WorkspaceAuthorization.WorkspacePermission In pPermissions
                If Authorization.GrantsPermission(Permission) Then
                    Return True
                End If
            Next

            Return False

        End Function

#End Region

#Region "Datasource-Authorizations"

        ''' <summary>
        ''' Copies the user's datasource entries into a new list while the lock is held, so a later
        ''' Rebuild clearing the tables does not change the returned list. The entries in it are the
        ''' same stored instances.
        ''' </summary>
        Friend Function GetDatasourceAuthorizations(pUser As User) As IEnumerable(Of EffectiveDatasourceAuthorization)

            Dim EffectiveDatasourceAuthorizations As New List(Of EffectiveDatasourceAuthorization)()

            Using CreateLock()

                If DatasourceAuthorizations.ContainsKey(pUser.Id) Then
                    ' An unknown user Id leaves the list empty instead of throwing.
                    EffectiveDatasourceAuthorizations.AddRange(DatasourceAuthorizations(pUser.Id).Values)
                End If

            End Using

            Return EffectiveDatasourceAuthorizations

        End Function

        ''' <summary>
        ''' Narrows the user's datasource entries to those whose datasource belongs to the given
        ''' workspace, compared by Id, with filtering done on the copy outside the lock.
        ''' </summary>
        Friend Function GetDatasourceAuthorizations(pUser As User, pWorkspace As Workspace) As IEnumerable(Of EffectiveDatasourceAuthorization)

            Dim EffectiveDatasourceAuthorizations As New List(Of EffectiveDatasourceAuthorization)()

            For Each DatasourceAuthorization As EffectiveDatasourceAuthorization In GetDatasourceAuthorizations(pUser)

                If DatasourceAuthorization.Datasource.Workspace.Id = pWorkspace.Id Then
                    EffectiveDatasourceAuthorizations.Add(DatasourceAuthorization)
                End If

            Next

            Return EffectiveDatasourceAuthorizations

        End Function

        ''' <summary>
        ''' True when any of the user's datasources in the given workspace grants any of the listed
        ''' permissions. No datasources or no permissions gives False.
        ''' </summary>
        Friend Function HasDatasourceAuthorization(pUser As User, pWorkspace As Workspace, ParamArray pPermissions As DatasourceAuthorization.DatasourcePermission()) As Boolean

            For Each DatasourceAuthorization As EffectiveDatasourceAuthorization In GetDatasourceAuthorizations(pUser, pWorkspace)

                For Each Permission As DatasourceAuthorization.DatasourcePermission In pPermissions
                    If DatasourceAuthorization.GrantsPermission(Permission) Then
                        Return True
                    End If
                Next

            Next

            Return False

        End Function

#End Region

#Region "Report-Authorizations"

        ''' <summary>
        ''' Copies the user's report entries under the lock into a new list. An unknown user gives
        ''' an empty list.
        ''' </summary>
        Friend Function GetReportAuthorizations(pUser As User) As IEnumerable(Of EffectiveReportAuthorization)

            Dim EffectiveReportAuthorizations As New List(Of EffectiveReportAuthorization)()

            Using CreateLock()

                If ReportAuthorizations.ContainsKey(pUser.Id) Then
                    EffectiveReportAuthorizations.AddRange(ReportAuthorizations(pUser.Id).Values)
                End If

            End Using

            Return EffectiveReportAuthorizations

        End Function

        ''' <summary>
        ''' Keeps only the user's report entries whose report's workspace Id equals the given
        ''' workspace's Id.
        ''' </summary>
        Friend Function GetReportAuthorizations(pUser As User, pWorkspace As Workspace) As IEnumerable(Of EffectiveReportAuthorization)

            Dim EffectiveReportAuthorizations As New List(Of EffectiveReportAuthorization)()

            For Each ReportAuthorization As EffectiveReportAuthorization In GetReportAuthorizations(pUser)

                If ReportAuthorization.Report.Workspace.Id = pWorkspace.Id Then
                    EffectiveReportAuthorizations.Add(ReportAuthorization)
                End If

            Next

            Return EffectiveReportAuthorizations

        End Function

        ''' <summary>
        ''' True when any of the user's reports in the given workspace grants any of the listed
        ''' permissions, and False when there are none.
        ''' </summary>
        Friend Function HasReportAuthorization(pUser As User, pWorkspace As Workspace, ParamArray pPermissions As ReportAuthorization.ReportPermission()) As Boolean

            For Each ReportAuthorization As EffectiveReportAuthorization In GetReportAuthorizations(pUser, pWorkspace)

                For Each Permission As ReportAuthorization.ReportPermission In pPermissions
                    If ReportAuthorization.GrantsPermission(Permission) Then
                        Return True
                    End If
                Next

            Next

            Return False

        End Function

#End Region

#Region "Task-Authorizations"

        ''' <summary>
        ''' Copies the user's task entries under the lock into a new list. An unknown user gives an
        ''' empty list.
        ''' </summary>
        Friend Function GetTaskAuthorizations(pUser As User) As IEnumerable(Of EffectiveTaskAuthorization)

            Dim EffectiveTaskAuthorizations As New List(Of EffectiveTaskAuthorization)()

            Using CreateLock()

                If TaskAuthorizations.ContainsKey(pUser.Id) Then
                    EffectiveTaskAuthorizations.AddRange(TaskAuthorizations(pUser.Id).Values)
                End If

            End Using

            Return EffectiveTaskAuthorizations

        End Function

        ''' <summary>
        ''' Keeps only the user's task entries whose task's workspace Id equals the given
        ''' workspace's Id.
        ''' </summary>
        Friend Function GetTaskAuthorizations(pUser As User, pWorkspace As Workspace) As IEnumerable(Of EffectiveTaskAuthorization)

            Dim EffectiveTaskAuthorizations As New List(Of EffectiveTaskAuthorization)()

            For Each TaskAuthorization As EffectiveTaskAuthorization In GetTaskAuthorizations(pUser)

                If TaskAuthorization.Task.Workspace.Id = pWorkspace.Id Then
                    EffectiveTaskAuthorizations.Add(TaskAuthorization)
                End If

            Next

            Return EffectiveTaskAuthorizations

        End Function

        ''' <summary>
        ''' True when any of the user's tasks in the given workspace grants any of the listed
        ''' permissions, and False when there are none.
        ''' </summary>
        Friend Function HasTaskAuthorization(pUser As User, pWorkspace As Workspace, ParamArray pPermissions As TaskAuthorization.TaskPermission()) As Boolean

            For Each TaskAuthorization As EffectiveTaskAuthorization In GetTaskAuthorizations(pUser, pWorkspace)

                For Each Permission As TaskAuthorization.TaskPermission In pPermissions
                    If TaskAuthorization.GrantsPermission(Permission) Then
                        Return True
                    End If
                Next

            Next

            Return False

        End Function

#End Region

    End Class

End Namespace
