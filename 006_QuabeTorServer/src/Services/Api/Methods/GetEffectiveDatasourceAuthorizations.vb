' Lists a user's effective datasource authorizations within one workspace. The results can be
' narrowed to one datasource, to those that grant one permission, or both. UserId and WorkspaceId
' are required and must name existing entities, otherwise an exception stops the call. Every
' authorization from User.GetDatasourceAuthorizations passes through both optional filters before
' being converted for the reply.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetEffectiveDatasourceAuthorizations
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lUser As User = Nothing
			Dim lWorkspace As Workspace = Nothing
			' This default is never used for filtering, because lGrantsPermission only becomes
			' True when a Permission parameter is supplied.
			Dim lPermission As DatasourceAuthorization.DatasourcePermission = DatasourceAuthorization.DatasourcePermission.RequestDatasourceObject
			Dim lGrantsPermission As Boolean = False
			' Guid.Empty stands for "no datasource filter" in the check inside the loop.
			Dim lDatasourceId As Guid = Guid.Empty
			Dim lEffectiveAuthorizationStructures As New InteropStructureCollection(Of EffectiveDatasourceAuthorizationStructure)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "UserId", "WorkspaceId")
			lUser = RuntimeContext.Repository.QueryEntity(Of User)(New Guid(Me.Request.Parameters("UserId")))
			If (lUser Is Nothing) Then
				Throw New Exception("A user with the given ID does not exist.")
			End If
			lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(Me.Request.Parameters("WorkspaceId")))
			If (lWorkspace Is Nothing) Then
				Throw New Exception("A workspace with the given ID does not exist.")
			End If
			If (Me.Request.Parameters.ContainsKey("DatasourceId")) Then
				lDatasourceId = New Guid(Me.Request.Parameters("DatasourceId"))
			End If
			If (Me.Request.Parameters.ContainsKey("Permission")) Then
				lGrantsPermission = True
				' The permission arrives as the enum's numeric value. Convert.ToByte throws for
				' text outside 0 to 255, and CType does not check that the number is a defined
				' member.
				lPermission = CType(Convert.ToByte(Me.Request.Parameters("Permission")), DatasourceAuthorization.DatasourcePermission)
			End If

			For Each lEffectiveAuthorization As EffectiveDatasourceAuthorization In lUser.GetDatasourceAuthorizations(lWorkspace)
				' An entry is kept only if it passes both filters. With Permission and
				' DatasourceId both given, at most the entries for that datasource are returned,
				' and only if they grant the permission. With neither given, every entry is
				' returned.
				If (Not lGrantsPermission OrElse lEffectiveAuthorization.GrantsPermission(lPermission)) Then
					If (lDatasourceId = Guid.Empty OrElse lEffectiveAuthorization.Datasource.Id = lDatasourceId) Then
						lEffectiveAuthorizationStructures.Add(InteropConverter.ConvertToInteropStructure(lEffectiveAuthorization))
					End If
				End If
			Next

			Return lEffectiveAuthorizationStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
