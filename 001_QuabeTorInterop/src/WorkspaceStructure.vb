''' <summary>
''' Named root entity with notification e-mail settings: a flag defaulting to off, an e-mail server,
''' and a read-only recipient collection that can hold users or groups.
''' </summary>
Public Class WorkspaceStructure
	Inherits RootEntityStructure


	<InteropStructureProperty>
	Public Property Name As String = String.Empty

	<InteropStructureProperty>
	Public Property SendNotificationEMails As Boolean = False

	<InteropStructureProperty>
	Public Property EMailServer As EMailServerStructure = Nothing

	<InteropStructureProperty>
	Public ReadOnly Property NotificationEMailRecipients As New InteropStructureCollection(Of UserContainerStructure)


End Class
