' Adds an expression element that shows a datasource variable. The variable's name serves as the
' base of the element code, as the element's name, and inside the expression, together with the
' datasource name looked up from the variable's datasource id.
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
	Friend Sub LayoutingContentElementForVariables(
	 pVariable As DatasourceVariableReferenceStructure
	)
		MyBase.AddElement(
		 Sub(pElement As ReportElementStructure)
			Dim expressionElement As ExpressionReportElementStructure = pElement.CastAs(Of ExpressionReportElementStructure)()
			expressionElement.Code = Me.GetValidReportElementCode(
			 pVariable.VariableName
			)
			expressionElement.Name = pVariable.VariableName
			' E.g. variable "Year" in datasource "Sales" gives the expression
			' [Datasource].[Sales].[Variable].[Year].
			expressionElement.Content = New ExpressionStructure(
			  String.Concat(
			   "[Datasource].[", DataContext.GetDatasource(
				pVariable.DatasourceId
			   ).Name,
			   "].[Variable].[", pVariable.VariableName, "]"
			  )
			)
		 End Sub,
		 SaveLayouting:=True
		)
	End Sub

#End Region

End Class
End Namespace
