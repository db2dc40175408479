''' <summary>
''' Holds an app id, container name and app name as an InteropStructure, each starting as an empty
''' string rather than Nothing.
''' </summary>
Public Class QlikSenseAppReferenceStructure
	Inherits InteropStructure

	Public Sub New()
		MyBase.New()
	End Sub

	<InteropStructureProperty(False)>
	Public Property AppId As String = String.Empty

	<InteropStructureProperty(False)>
	Public Property ContainerName As String = String.Empty

	<InteropStructureProperty(False)>
	Public Property AppName As String = String.Empty

End Class
