' Stores a named calendar filter owned by a user, with four child lists that pick the workspaces,
' users, reports and tasks to filter on. IsEmpty tells whether any of these lists holds an entry.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class ExecutionCalendarFilter
    Inherits RootEntity


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The owning user is marked for cascaded deletion, and each child list below is marked for
    ''' cascaded removal, so the persistence layer deletes this filter and its list entries along
    ''' with their targets.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property User As User = Nothing

    <EntityProperty>
    Friend Property Name As String = String.Empty

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property FilteredWorkspaces As New EntityList(Of Workspace)

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property FilteredUsers As New EntityList(Of User)

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property FilteredReports As New EntityList(Of Report)

    <ChildEntityList(ChildEntityListFeature.CascadedRemoval)>
    Friend ReadOnly Property FilteredTasks As New EntityList(Of Task)

#End Region


    ''' <summary>
    ''' Returns False at the first list that has entries, in the order workspaces, users, reports,
    ''' tasks. It returns True only when all four lists are empty. Name and User play no part in the
    ''' result.
    ''' </summary>
    Friend Function IsEmpty() As Boolean

      If (Me.FilteredWorkspaces.Count <> 0) Then

        Return False

      ElseIf (Me.FilteredUsers.Count <> 0) Then

        Return False

      ElseIf (Me.FilteredReports.Count <> 0) Then

        Return False

      ElseIf (Me.FilteredTasks.Count <> 0) Then

        Return False

      End If

      Return True

    End Function

  End Class
End Namespace
