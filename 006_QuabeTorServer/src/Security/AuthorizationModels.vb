' Each class records, for one user and one target entity (a task, datasource, report or
' workspace), the permissions that apply to that pair. The constructor stores the user and the
' target and seeds the list with a single permission. More permissions can be appended later
' through the Permissions list. GrantsPermission then answers whether a given permission is in
' that list.
Imports QuabeTor.Server.Persistency.Entities

Namespace Security

Friend Class EffectiveTaskAuthorization

    ''' <summary>
    ''' The list starts with exactly this one permission; ReadOnly only stops the list from being
    ''' replaced, so callers can still add or remove entries.
    ''' </summary>
    Friend Sub New(pUser As Persistency.Entities.User, pTask As Persistency.Entities.Task, pPermission As Persistency.Entities.TaskAuthorization.TaskPermission)
        Me.User = pUser
        Me.Task = pTask
        Me.Permissions.Add(pPermission)
    End Sub

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing
    Friend ReadOnly Property Task As Persistency.Entities.Task = Nothing
    ''' <summary>
    ''' Duplicates are not filtered out, which is harmless because lookups only test membership.
    ''' </summary>
    Friend ReadOnly Property Permissions As New List(Of Persistency.Entities.TaskAuthorization.TaskPermission)

    ''' <summary>
    ''' List.Contains uses the permission type's default equality, so a permission counts only if it
    ''' was stored itself; holding one permission never implies another.
    ''' </summary>
    Friend Function GrantsPermission(ByVal pPermission As Persistency.Entities.TaskAuthorization.TaskPermission) As Boolean
        If Me.Permissions.Contains(pPermission) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class

Friend Class EffectiveDatasourceAuthorization

    ''' <summary>
    ''' Same shape as the task variant: one seeded permission, and the list stays open to later
    ''' additions.
    ''' </summary>
    Friend Sub New(pUser As Persistency.Entities.User, pDatasource As Persistency.Entities.Datasource, pPermission As Persistency.Entities.DatasourceAuthorization.DatasourcePermission)
        Me.User = pUser
        Me.Datasource = pDatasource
        Me.Permissions.Add(pPermission)
    End Sub

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing
    Friend ReadOnly Property Datasource As Persistency.Entities.Datasource = Nothing
    Friend ReadOnly Property Permissions As New List(Of Persistency.Entities.DatasourceAuthorization.DatasourcePermission)

    Friend Function GrantsPermission(ByVal pPermission As Persistency.Entities.DatasourceAuthorization.DatasourcePermission) As Boolean
        If Me.Permissions.Contains(pPermission) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class

Friend Class EffectiveReportAuthorization

    ''' <summary>
    ''' Mirrors the task variant, with the report as the target entity.
    ''' </summary>
    Friend Sub New(pUser As Persistency.Entities.User, pReport As Persistency.Entities.Report, pPermission As Persistency.Entities.ReportAuthorization.ReportPermission)
        Me.User = pUser
        Me.Report = pReport
        Me.Permissions.Add(pPermission)
    End Sub

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing
    Friend ReadOnly Property Report As Persistency.Entities.Report = Nothing
    Friend ReadOnly Property Permissions As New List(Of Persistency.Entities.ReportAuthorization.ReportPermission)

    Friend Function GrantsPermission(ByVal pPermission As Persistency.Entities.ReportAuthorization.ReportPermission) As Boolean
        If Me.Permissions.Contains(pPermission) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class

Friend Class EffectiveWorkspaceAuthorization

    Friend Sub New(pUser As Persistency.Entities.User, pWorkspace As Persistency.Entities.Workspace, pPermission As Persistency.Entities.WorkspaceAuthorization.WorkspacePermission)
        Me.User = pUser
        Me.Workspace = pWorkspace
        Me.Permissions.Add(pPermission)
    End Sub

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing
    Friend ReadOnly Property Workspace As Persistency.Entities.Workspace = Nothing
    Friend ReadOnly Property Permissions As New List(Of Persistency.Entities.WorkspaceAuthorization.WorkspacePermission)

    ''' <summary>
    ''' Returns False if a caller has emptied the list, since nothing remains to match.
    ''' </summary>
    Friend Function GrantsPermission(ByVal pPermission As Persistency.Entities.WorkspaceAuthorization.WorkspacePermission) As Boolean
        If Me.Permissions.Contains(pPermission) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
End Namespace
