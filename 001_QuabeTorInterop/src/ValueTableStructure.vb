''' <summary>
''' Workspace entity for a value table, carrying only a name.
''' </summary>
Public Class ValueTableStructure
	Inherits WorkspaceEntityStructure

	<InteropStructureProperty>
	Public Property Name As String = String.Empty


End Class
