''' <summary>
''' Root entity base shared by users and user groups, adding no members.
''' </summary>
Public Class UserContainerStructure
	Inherits RootEntityStructure


End Class
