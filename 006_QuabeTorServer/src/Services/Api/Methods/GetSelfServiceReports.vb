Imports QuabeTor.Interop
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Interop

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetSelfServiceReports
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		''' <summary>
		''' Lists the reports of a workspace that a user may request, by the user's effective report
		''' authorizations, in the order of the report names.
		''' </summary>
		Friend Overrides Function Execute() As IInteropObject
			Dim lUser As User = Nothing
			Dim lWorkspace As Workspace = Nothing
			Dim lReportStructures As New InteropStructureCollection(Of ReportStructure)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "UserId", "WorkspaceId")
			lUser = RuntimeContext.Repository.QueryEntity(Of User)(New Guid(Me.Request.Parameters("UserId")))
			If (lUser Is Nothing) Then
				Throw New Exception("A user with the given ID does not exist.")
			End If
			lWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(New Guid(Me.Request.Parameters("WorkspaceId")))
			If (lWorkspace Is Nothing) Then
				Throw New Exception("A workspace with the given ID does not exist.")
			End If

			For Each lEffectiveAuthorization In lUser.GetReportAuthorizations(lWorkspace).OrderBy(Function(qAuthorization) qAuthorization.Report.Name)
				If (lEffectiveAuthorization.GrantsPermission(ReportAuthorization.ReportPermission.Request)) Then
					lReportStructures.Add(InteropConverter.ConvertToInteropStructure(lEffectiveAuthorization.Report))
				End If
			Next

			Return lReportStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
