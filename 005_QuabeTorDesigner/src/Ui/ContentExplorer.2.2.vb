' Adds a table report element for a datasource object. The base class's AddElement is given a
' callback that sets the element's code from the object id, copies the object's name, and links
' the element to the datasource and object by id.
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

#Region "Layout Subs"
	Friend Sub LayoutingContentElementForTables(
	 pDatasourceObject As DatasourceObjectReferenceControl
	)
		MyBase.AddElement(
		 Sub(pElement As ReportElementStructure)
			' The generic element is treated as a table, so this relies on AddElement creating a
			' table-typed element.
			Dim tableElement As TableReportElementStructure = pElement.CastAs(Of TableReportElementStructure)()
			tableElement.Code = Me.GetValidReportElementCode(
			 pDatasourceObject.DatasourceObject.ObjectId
			)
			tableElement.Name = pDatasourceObject.DatasourceObject.Name
			' The datasource id comes from the control and the object id from its datasource
			' object; together they identify the table's data source.
			tableElement.DatasourceObject = New DatasourceObjectReferenceStructure()
			tableElement.DatasourceObject.DatasourceId = pDatasourceObject.DatasourceId
			tableElement.DatasourceObject.ObjectId = pDatasourceObject.DatasourceObject.ObjectId
		 End Sub,
		 SaveLayouting:=True
		)
	End Sub

#End Region

End Class
End Namespace
