Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents settings that deal with <see cref="XmlReportVisualizationReportElement"/>s
  ''' that should be excluded from the <see cref="XmlReport"/> generation.
  ''' </summary>
  Friend Class XmlReportVisualizationReportElementExclusionSettings
    Inherits VisualizationReportElementExclusionSettings

    ''' <summary>
    ''' New settings exclude the element outright until another behavior is assigned.
    ''' </summary>
    Public Sub New()
      ExclusionBehavior = XmlReport.XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement
    End Sub

#Region "Properties"

    <EntityProperty()>
    Friend Property ExclusionBehavior As XmlReport.XmlReportVisualizationReportElementExclusionBehavior

#End Region

  End Class
End Namespace
