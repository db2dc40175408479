' Reports which file types CreateReportDocumentFromDatasourceObjectSpecification can produce as
' table exports, as graphic exports and as page-layouted documents. Each of the three shared lists
' is copied into its own list, turned into an array and set on one result structure. The call
' takes no request parameters and answers GET.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Interop
Imports QuabeTor.Server.Http

Namespace Services.Api.Methods

	''' <ignore />
	Friend Class GetCreateReportDocumentFromDatasourceObjectSpecificationFileTypeCompatibility
		Inherits ApiMethod

		Friend Sub New(ByVal pRequest As HttpRequest)
			MyBase.New(pRequest)
		End Sub

		Friend Overrides Function Execute() As IInteropObject
			Dim lResultStructure As CreateReportDocumentFromDatasourceObjectSpecificationFileTypeCompatibilityStructure = Nothing
			Dim lTableExportFileTypeList As New List(Of Global.QuabeTor.Interop.FileType)()
			Dim lGraphicExportFileTypeList As New List(Of Global.QuabeTor.Interop.FileType)()
			Dim lPageLayouteFileTypeList As New List(Of Global.QuabeTor.Interop.FileType)()

			lResultStructure = New CreateReportDocumentFromDatasourceObjectSpecificationFileTypeCompatibilityStructure()
			For Each lTableExportFileType As Io.FileType In CreateReportDocumentFromDatasourceObjectSpecification.GetCompatibleTableExportFileTypes()
				' The loop variable is the server's Io.FileType, but the list holds
				' Interop.FileType, so each Add depends on a conversion between the two types.
				lTableExportFileTypeList.Add(lTableExportFileType)
			Next
			For Each lGraphicExportFileType As Io.FileType In CreateReportDocumentFromDatasourceObjectSpecification.GetCompatibleGraphicExportFileTypes()
				lGraphicExportFileTypeList.Add(lGraphicExportFileType)
			Next
			For Each lPageLayoutFileType As Io.FileType In CreateReportDocumentFromDatasourceObjectSpecification.GetCompatiblePageLayoutedFileTypes()
				lPageLayouteFileTypeList.Add(lPageLayoutFileType)
			Next
			' Each array keeps the order in which the specification yields its types. A category
			' with no compatible types becomes an empty array, not Nothing.
			lResultStructure.ExportAsTableSupporters = lTableExportFileTypeList.ToArray()
			lResultStructure.ExportAsGraphicSupporters = lGraphicExportFileTypeList.ToArray()
			lResultStructure.PageLayoutSupporters = lPageLayouteFileTypeList.ToArray()

			Return lResultStructure
		End Function

		Friend Overrides ReadOnly Property RequiredHttpRequestMethod() As String
			Get
				Return "GET"
			End Get
		End Property
	End Class

End Namespace
