' Loads a single subscription by its Id and returns its interop structure; if no subscription has
' that id, the call throws an exception instead.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetSubscription
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lSubscriptionList As EntityList(Of Subscription)

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "Id")
			' The query uses an Id equality condition, so a missing subscription yields an empty
			' list instead of Nothing.
			lSubscriptionList = RuntimeContext.Repository.QueryEntities(Of Subscription)(New EntityPropertyQueryCondition("Id", EntityPropertyQueryOperator.Equals, New Guid(Me.Request.Parameters("Id"))))
			If (lSubscriptionList.Count = 0) Then
				' The message repeats the id text exactly as sent, which shows the caller which
				' value matched nothing.
				Throw New Exception("A subscription with ID '" & Me.Request.Parameters("Id") & "' does not exist.")
			End If

			Return InteropConverter.ConvertToInteropStructure(lSubscriptionList.First())
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
