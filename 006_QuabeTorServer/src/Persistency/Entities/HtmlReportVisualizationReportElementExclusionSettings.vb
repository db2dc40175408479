' Holds how an HTML report treats a visualization element marked for exclusion. The default is
' ExcludeElement.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

    Friend Class HtmlReportVisualizationReportElementExclusionSettings
        Inherits VisualizationReportElementExclusionSettings

#Region "Constructors"
        Public Sub New()
            Me.ExclusionBehavior = HtmlReport.HtmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
        End Sub
#End Region

#Region "Properties"
        <EntityProperty()>
        Friend Property ExclusionBehavior As HtmlReport.HtmlReportVisualizationReportElementExclusionBehavior
#End Region

    End Class
End Namespace
