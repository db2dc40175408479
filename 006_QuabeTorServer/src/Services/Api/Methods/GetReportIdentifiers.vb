' Lists lightweight report identifiers (id, name, type name, workspace id) instead of full report
' structures. An optional NamePattern adds a regular-expression condition on the report name, and
' the base class's workspace filter helper may add a condition on the Workspace property. Every
' report matching all collected conditions is returned.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetReportIdentifiers
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lQueryConditions As New List(Of EntityQueryCondition)()
			Dim lReportIdentifierStructures As New InteropStructureCollection(Of ReportIdentifierStructure)()

			If (Me.Request.Parameters.ContainsKey("NamePattern")) Then
				' NamePattern is treated as a regular expression, so "^Sales" matches names that
				' start with "Sales".
				lQueryConditions.Add(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.MatchRegularExpressionPattern, Me.Request.Parameters("NamePattern")))
			End If
			Me.AddWorkspaceFilterCondition(lQueryConditions, "Workspace")

			For Each lReport As Report In RuntimeContext.Repository.QueryEntities(Of Report)(lQueryConditions.ToArray())
				' Reading lReport.Workspace.Id requires every returned report to have a workspace
				' loaded.
				lReportIdentifierStructures.Add(New ReportIdentifierStructure(lReport.Id, lReport.Name, lReport.TypeName, lReport.Workspace.Id))
			Next

			Return lReportIdentifierStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
