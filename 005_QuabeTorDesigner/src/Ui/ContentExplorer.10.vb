' Adds a chart report element for a datasource object by giving the base class's AddElement a
' callback that fills in the new element. The callback builds the element's code from the object
' id, copies the object's name, and links the element to its datasource and object by id.
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Mime.MediaTypeNames
Imports Application = QuabeTor.Designer.Domain.Application
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports DataContext = QuabeTor.Designer.Data.DataContext
Imports System.Net.Http
Imports QuabeTor.Designer.Ui.CommandHandler
Imports System.Security.Permissions
Imports HtmlAgilityPack
Imports System.Web

Namespace Ui
Partial Class ContentExplorer
	Inherits BaseControl

#Region "Layout Subs"
	Friend Sub LayoutingContentElementForCharts(
	 pDatasourceObject As DatasourceObjectReferenceControl
	)
		MyBase.AddElement(
		 Sub(pElement As ReportElementStructure)
			' The callback gets a general report element and treats it as a chart, so it relies on
			' AddElement supplying a chart-typed element.
			Dim chartElement As ChartReportElementStructure = pElement.CastAs(Of ChartReportElementStructure)()
			chartElement.Code = Me.GetValidReportElementCode(
			 pDatasourceObject.DatasourceObject.ObjectId
			)
			chartElement.Name = pDatasourceObject.DatasourceObject.Name
			' A new reference is built from the ids held by the control, so the element stores
			' where its data comes from rather than the control itself.
			chartElement.DatasourceObject = New DatasourceObjectReferenceStructure()
			chartElement.DatasourceObject.DatasourceId = pDatasourceObject.DatasourceId
			chartElement.DatasourceObject.ObjectId = pDatasourceObject.DatasourceObject.ObjectId
		 End Sub,
		 SaveLayouting:=True
		)
	End Sub

#End Region

End Class
End Namespace
