''' <summary>
''' Lightweight reference to a report by id, name, type string and owning workspace id. The
''' parameterless constructor sets both ids to Guid.Empty and both strings to empty.
''' </summary>
Public Class ReportIdentifierStructure
    Inherits InteropStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Id As Guid
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Name As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Type As String
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property WorkspaceId As Guid

    Public Sub New()

        MyBase.New()

        Me.Id = Guid.Empty
        Me.Name = String.Empty
        Me.Type = String.Empty
        Me.WorkspaceId = Guid.Empty

    End Sub

    ''' <summary>
    ''' Chains to the parameterless constructor first so the base is built, then overwrites all four
    ''' values; a Nothing name or type is stored as given.
    ''' </summary>
    Public Sub New(pId As Guid, pName As String, pType As String, pWorkspaceId As Guid)

        Me.New
        Me.Id = pId
        Me.Name = pName
        Me.Type = pType
        Me.WorkspaceId = pWorkspaceId

    End Sub

End Class
