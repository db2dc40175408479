' Fetches one stored request by its Id and returns it as an interop structure, throwing when no
' request has that id.
Imports QuabeTor.Interop
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetRequest
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lRequests As Persistency.EntityList(Of Persistency.Entities.Request)

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id")
			' The lookup goes through an equality condition on Id, so a missing id comes back as
			' an empty list that is checked below rather than as Nothing.
			lRequests = RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.Request)(New Persistency.Querying.EntityPropertyQueryCondition("Id", Persistency.Querying.EntityPropertyQueryOperator.Equals, New Guid(Me.Request.Parameters("Id"))))
			If (lRequests.Count = 0) Then
				Throw New Exception("A request with ID '" & Me.Request.Parameters("Id") & "' does not exist.")
			End If

			' Only the first match is converted; since the condition is equality on Id, at most
			' one match is expected.
			Return InteropConverter.ConvertToInteropStructure(lRequests.First())
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
