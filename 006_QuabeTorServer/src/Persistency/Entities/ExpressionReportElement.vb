' Defines a report element whose output is the raw scalar result of evaluating its Content
' expression, with no datasource object behind it.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents a visualization inserted by evaluating an expression.
  ''' </summary>
  Friend Class ExpressionReportElement
    Inherits VisualizationReportElement

#Region "Public Constructors"

    Public Sub New()

    End Sub

#End Region

#Region "Public Properties"

    Friend Overrides ReadOnly Property VisualizationType As VisualizationReportElementVisualizationType = VisualizationReportElementVisualizationType.RawValue

    <EntityProperty()>
    Friend Property Content As Expression = Nothing

#End Region

#Region "Public Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' Content is required because CreateVisualization evaluates it without a null check.
      If Content Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Content)))
      End If

    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Function CreateVisualization(pParameters As NamedValueCollection) As Object

      ' The parameters are not used; the visualization is whatever single value the expression
      ' yields.
      Return Content.EvaluateScalar()

    End Function

    Friend Overrides Function GetDatasourceObject() As DatasourceObjectReference

      ' No datasource object is linked, since the value comes from the expression alone.
      Return Nothing

    End Function

#End Region

  End Class
End Namespace
