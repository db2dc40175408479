' A report element that shows a hyperlink built from two expressions, one for the URL and one for
' the link text. Validation reports each missing expression on its own. CreateVisualization
' evaluates both as scalar strings into a Data.Hyperlink. The element draws on no datasource
' object.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
Friend Class HyperlinkReportElement
    Inherits VisualizationReportElement

    Friend Overrides ReadOnly Property VisualizationType As VisualizationReportElement.VisualizationReportElementVisualizationType
        Get
            Return VisualizationReportElementVisualizationType.Hyperlink
        End Get
    End Property

    <EntityProperty()>
    Friend Property Url As Expression = Nothing

    <EntityProperty()>
    Friend Property Text As Expression = Nothing

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
        ' Call base implementation
        MyBase.CollectValidationMessages(pResult)

        ' URL
        If Url Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Url"))
        ' The two checks are independent, so an element with neither expression set gets two
        ' messages.
        If Text Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("Text"))
    End Sub

    ''' <summary>
    ''' pParameters is not used here. Url and Text must both be set, which the validation above
    ''' reports on.
    ''' </summary>
    Protected Overrides Function CreateVisualization(pParameters As NamedValueCollection) As Object
        Return New QuabeTor.Server.Data.Hyperlink(Url.EvaluateScalar(Of String)(),
                                                       Text.EvaluateScalar(Of String)())
    End Function

    Friend Overrides Function GetDatasourceObject() As DatasourceObjectReference
        ' Nothing, because a hyperlink is built only from its own expressions and not from a
        ' datasource object.
        Return Nothing
    End Function
End Class
End Namespace
