' Returns the file types that one report supports, each wrapped in a FileTypeStructure. ReportId
' is required; the answer comes from Report.GetSupportedFileTypes on the loaded report.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Interop
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetReportSupportedFileTypes
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lReport As Report = Nothing
			Dim lFileTypeStructures As New InteropStructureCollection(Of FileTypeStructure)()

			Me.ValidateParameters(ApiMethod.ParameterValidationType.All, "ReportId")
			lReport = RuntimeContext.Repository.QueryEntity(Of Report)(New Guid(Me.Request.Parameters("ReportId")))
			' An unknown ReportId gives an empty collection instead of an exception, so an empty
			' reply cannot tell "no such report" from "no supported types".
			If (lReport IsNot Nothing) Then
				For Each lFileType As Io.FileType In lReport.GetSupportedFileTypes()
					lFileTypeStructures.Add(New FileTypeStructure(lFileType))
				Next
			End If

			Return lFileTypeStructures
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property

	End Class

End Namespace
