''' <summary>
''' References a task by id, name and owning workspace id. The parameterless constructor sets both
''' ids to Guid.Empty and the name to empty.
''' </summary>
Public Class TaskIdentifierStructure
    Inherits InteropStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Id As Guid
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Name As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property WorkspaceId As Guid

    Public Sub New()

        MyBase.New()

        Me.Id = Guid.Empty
        Me.Name = String.Empty
        Me.WorkspaceId = Guid.Empty

    End Sub

    ''' <summary>
    ''' Runs the parameterless constructor first, then overwrites all three values with the given
    ''' ones.
    ''' </summary>
    Public Sub New(pId As Guid, pName As String, pWorkspaceId As Guid)

        Me.New
        Me.Id = pId
        Me.Name = pName
        Me.WorkspaceId = pWorkspaceId

    End Sub

End Class
