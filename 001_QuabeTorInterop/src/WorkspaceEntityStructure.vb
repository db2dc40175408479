''' <summary>
''' Abstract root entity base that links an entity to a workspace.
''' </summary>
Public MustInherit Class WorkspaceEntityStructure
	Inherits RootEntityStructure

	<InteropStructureProperty>
	Public Property Workspace As WorkspaceStructure = Nothing

End Class
