Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents that the expression portion represents HTML Body.
  ''' </summary>
  Friend Class ReportDocumentHtmlBodyExpressionPortion
    Inherits ExpressionPortion

#Region "PROPERTIES"
    ''' <summary>
    ''' Gets or sets name of the report document.
    ''' </summary>
    <EntityProperty()>
    Friend Property ReportDocumentName As String = String.Empty
#End Region

#Region "METHODS"
    ''' <summary>
    ''' Creates the Html Body expression portion.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Creates the Html Body expression portion.
    ''' </summary>
    Friend Sub New(pReportDocumentName As String)
      ' The name is stored as given and used unchanged in ToCode.
      ReportDocumentName = pReportDocumentName
    End Sub

    ''' <summary>
    ''' Converts the expression portion to code that should be used as part of expression code.
    ''' </summary>
    ''' <returns>Expression code.</returns>
    Friend Overrides Function ToCode() As String
      ' For the name "Sales" this gives [ReportDocument].[Sales].[HtmlBody]. The name is inserted
      ' without escaping.
      Return "[ReportDocument].[" & ReportDocumentName & "].[HtmlBody]"
    End Function
#End Region
  End Class
End Namespace
