' Returns a user's effective report authorizations in one workspace. The list can be filtered by
' report id and by a required permission. UserId and WorkspaceId are required and each must
' resolve to an existing entity, else an exception is thrown. The filters are then applied to
' every entry from User.GetReportAuthorizations before each match is converted for the reply.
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
	Friend Class GetEffectiveReportAuthorizations
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lUser As User = Nothing
			Dim lWorkspace As Workspace = Nothing
			' Request is only a placeholder; it takes part in filtering only when lGrantPermission
			' is set below.
			Dim lPermission As ReportAuthorization.ReportPermission = ReportAuthorization.ReportPermission.Request
			Dim lGrantPermission As Boolean = False
			Dim lReportId As Guid = Guid.Empty
			Dim lEffectiveAuthorizationStructures As New InteropStructureCollection(Of EffectiveReportAuthorizationStructure)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "UserId", "WorkspaceId")
			lUser = RuntimeContext.Repository.QueryEntity(Of User)(New Guid(Me.Request.Parameters("UserId")))
			If (lUser Is Nothing) Then
				Throw New Exception("A user with the given ID does not exist.")
			End If
			lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(Me.Request.Parameters("WorkspaceId")))
			If (lWorkspace Is Nothing) Then
				Throw New Exception("A workspace with the given ID does not exist.")
			End If
			If (Me.Request.Parameters.ContainsKey("Permission")) Then
				lGrantPermission = True
				' Permission is the numeric enum value; Convert.ToByte rejects values outside 0 to
				' 255, and CType accepts any byte, defined member or not.
				lPermission = CType(Convert.ToByte(Me.Request.Parameters("Permission")), ReportAuthorization.ReportPermission)
			End If
			If (Me.Request.Parameters.ContainsKey("ReportId")) Then
				' Left at Guid.Empty when absent, which the loop reads as "all reports".
				lReportId = New Guid(Me.Request.Parameters("ReportId"))
			End If

			For Each lEffectiveAuthorization As EffectiveReportAuthorization In lUser.GetReportAuthorizations(lWorkspace)
				' The permission test runs first and the report-id test second; an entry must pass
				' both. When a filter is absent, its check passes every entry.
				If (Not lGrantPermission OrElse lEffectiveAuthorization.GrantsPermission(lPermission)) Then
					If (lReportId = Guid.Empty OrElse lEffectiveAuthorization.Report.Id = lReportId) Then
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
