''' <summary>
''' Associates a workspace, initially Nothing, with an initially empty array of workspace permission
''' values, on top of the inherited authorization fields.
''' </summary>
Public Class EffectiveWorkspaceAuthorizationStructure
    Inherits EffectiveAuthorizationStructure

    Public Sub New()
        MyBase.New()
    End Sub

    <InteropStructureProperty(False)>
    Public Property Workspace() As WorkspaceStructure = Nothing

    <InteropStructureProperty(False)>
    Public Property Permissions() As WorkspaceAuthorizationStructure.WorkspacePermission() = {}

End Class
