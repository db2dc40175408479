' Lists subscriptions as interop structures. An optional NamePattern is matched as a regular
' expression against the subscription name. The base class's user and workspace filter helpers may
' add conditions on the User and Workspace properties. All collected conditions go to one
' repository query, and each subscription returned is converted.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetSubscriptions
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lQueryConditions As New List(Of EntityQueryCondition)()
			Dim lSubscriptionStructures As New InteropStructureCollection(Of SubscriptionStructure)()

			If (Me.Request.Parameters.ContainsKey("NamePattern")) Then
				' An invalid regular expression in NamePattern is passed straight into the query
				' condition unchecked.
				lQueryConditions.Add(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.MatchRegularExpressionPattern, Me.Request.Parameters("NamePattern")))
			End If
			' The property names "User" and "Workspace" must match the Subscription entity's
			' properties for the helper conditions to apply.
			Me.AddUserFilterCondition(lQueryConditions, "User")
			Me.AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

			' With no parameters and no conditions added by the helpers, the array is empty and
			' the query is unfiltered.
			For Each lSubscription As Subscription In RuntimeContext.Repository.QueryEntities(Of Subscription)(lQueryConditions.ToArray())
				lSubscriptionStructures.Add(InteropConverter.ConvertToInteropStructure(lSubscription))
			Next

			Return lSubscriptionStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
