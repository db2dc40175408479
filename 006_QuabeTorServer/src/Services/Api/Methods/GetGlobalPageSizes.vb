' Returns every GlobalPageSize stored in the repository, each converted to its interop structure.
' It takes no parameters and answers GET.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetGlobalPageSizes
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lGlobalPageSizeStructures As New InteropStructureCollection(Of GlobalPageSizeStructure)()

			' No conditions are passed, so nothing is filtered; an empty repository yields an
			' empty collection rather than an error.
			For Each lGlobalPageSize As GlobalPageSize In RuntimeContext.Repository.QueryEntities(Of GlobalPageSize)()
				lGlobalPageSizeStructures.Add(InteropConverter.ConvertToInteropStructure(lGlobalPageSize))
			Next

			Return lGlobalPageSizeStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
