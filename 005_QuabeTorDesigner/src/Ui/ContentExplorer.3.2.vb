' Adds an expression element that shows a datasource object's title. The element code is built
' from the object id plus a title suffix. The content is an expression that names the datasource
' by its looked-up name and the object by its id.
Imports System.Linq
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
	Friend Sub LayoutingContentElementForObjectTitle(
	 pDatasourceObject As DatasourceObjectReferenceControl
	)
		MyBase.AddElement(
		 Sub(pElement As ReportElementStructure)
			Dim expressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
			' The "_Title" suffix keeps the code apart from one based on the bare object id, e.g.
			' object "Orders" gives the base code "Orders_Title" before GetValidReportElementCode
			' adjusts it.
			expressionElement.Code = Me.GetValidReportElementCode(
			 String.Concat(
			  pDatasourceObject.DatasourceObject.ObjectId,
			  "_Title"
			 )
			)
			expressionElement.Name = pDatasourceObject.DatasourceObject.Name
			' The datasource is referenced by name, looked up from its id, e.g. datasource "Sales"
			' and object "Orders" give [Datasource].[Sales].[ObjectTitle].[Orders].
			expressionElement.Content = New ExpressionStructure(
			  String.Concat(
			   "[Datasource].[", DataContext.GetDatasource(
				pDatasourceObject.DatasourceId
			   ).Name,
			   "].[ObjectTitle].[", pDatasourceObject.DatasourceObject.ObjectId, "]"
			  )
			)
		 End Sub,
		 SaveLayouting:=True
		)
	End Sub

#End Region

End Class
End Namespace
