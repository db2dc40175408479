' Holds a cached snapshot of a datasource as a workspace entity: arrays of field, variable and
' bookmark names plus child lists of objects and reports. Object lookups scan Objects in order,
' and the required variant wraps the optional one and throws when nothing matches. Before each
' persist, the workspace is copied from the linked datasource so the cache stays in its
' datasource's workspace.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceCache
    Inherits WorkspaceEntity

    ''' <summary>
    ''' Starts the name lists as empty arrays rather than Nothing, so callers can loop over them
    ''' before any names are assigned.
    ''' </summary>
    Public Sub New()
        Datasource = Nothing
        FieldNames = New String() {}
        VariableNames = New String() {}
        BookmarkNames = New String() {}
    End Sub

    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property Datasource As Datasource

    <EntityProperty()>
    Friend Property FieldNames As String()

    <EntityProperty()>
    Friend Property VariableNames As String()

    <EntityProperty()>
    Friend Property BookmarkNames As String()

    <ChildEntityList()>
    Friend ReadOnly Property Objects As New EntityList(Of DatasourceObject)()

    <ChildEntityList()>
    Friend ReadOnly Property Reports As New EntityList(Of DatasourceReport)()

    Friend Function GetRequiredDatasourceObjectByObjectId(pObjectId As String) As DatasourceObject
        ' Try to find the object
        Dim lDatasourceObject As DatasourceObject = GetDatasourceObjectByObjectId(pObjectId)

        ' Manage result
        If lDatasourceObject IsNot Nothing Then
            Return lDatasourceObject
        Else
            ' The message reads Datasource.Name, so this path expects Datasource to be set.
            Throw New Exception($"An object with ID '{pObjectId}' cannot be found in datasource '{Datasource.Name}'. The reason could be an outdated cache or that the object no longer exists in the datasource.")
        End If
    End Function

    Friend Function GetDatasourceObjectByObjectId(pObjectId As String) As DatasourceObject
        ' Find object
        For Each lDatasourceObject As DatasourceObject In Objects
            ' The first match wins, so a duplicate ObjectId returns the earliest item in Objects.
            ' No match falls through to return Nothing.
            If lDatasourceObject.ObjectId = pObjectId Then
                Return lDatasourceObject
            End If
        Next

        ' Return nothing
        Return Nothing
    End Function

    Protected Overrides Sub OnBeforePersist()
        ' Call base implementation
        MyBase.OnBeforePersist()

        ' Adjust workspace
        Workspace = If(Datasource Is Nothing, Nothing, Datasource.Workspace)
    End Sub
End Class
End Namespace
