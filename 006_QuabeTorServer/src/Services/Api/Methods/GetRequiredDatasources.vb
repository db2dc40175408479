' Answers a request for the datasources an entity references: it loads a root entity by its "Id"
' parameter and returns one guid structure for each distinct datasource among that entity's
' references.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetRequiredDatasources
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lGuidList As New List(Of Guid)()
			Dim lGuidStructures As New InteropStructureCollection(Of GuidStructure)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id")
			Dim lEntity As RootEntity = RuntimeContext.Repository.QueryEntity(Of RootEntity)(New Guid(Me.Request.Parameters("Id")))
			' An unknown id gives an empty collection, not an error.
			If (lEntity Is Nothing) Then Return lGuidStructures
			With lEntity
				For Each lReference As EntityReference In .GetReferences()
					' The side list of ids keeps each datasource to one entry, so three references
					' to the same datasource yield a single guid.
					If (TypeOf lReference.ReferencedEntity Is Datasource AndAlso Not lGuidList.Contains(lReference.ReferencedEntity.Id)) Then
						lGuidStructures.Add(New GuidStructure(lReference.ReferencedEntity.Id))
						lGuidList.Add(lReference.ReferencedEntity.Id)
					End If
				Next
			End With

			Return lGuidStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				' This method is served only for GET requests.
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
