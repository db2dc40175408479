''' <summary>
''' Pairs a request holding local and global module collections with a response giving a success
''' flag, a code string, and error messages with line numbers. Both classes derive from
''' InteropStructure and tag each property with InteropStructureProperty(False).
''' </summary>
Public Class ModuleSyntaxValidationRequest
Inherits InteropStructure

	Public Sub New()
		MyBase.New()
	End Sub

	<InteropStructureProperty(False)>
	Public ReadOnly Property LocalModules As New InteropStructureCollection(Of LocalModuleStructure)

	<InteropStructureProperty(False)>
	Public ReadOnly Property GlobalModules As New InteropStructureCollection(Of GlobalModuleStructure)

End Class

Public Class ModuleSyntaxValidationResponse
Inherits InteropStructure

	Public Sub New()
		MyBase.New()
	End Sub

	''' <summary>
	''' Starts False, so a response that is never filled in reads as a failure.
	''' </summary>
	<InteropStructureProperty(False)>
	Public Property Success As Boolean = False


	<InteropStructureProperty(False)>
	Public Property ModulesCode As String = String.Empty

	<InteropStructureProperty(False)>
	Public Property ErrorMessages As String() = New String() {}

	<InteropStructureProperty(False)>
	Public Property ErrorMessageLineNumbers As Integer() = New Integer() {}

End Class
