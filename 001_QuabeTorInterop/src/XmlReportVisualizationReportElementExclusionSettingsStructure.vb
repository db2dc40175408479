''' <summary>
''' XML-report exclusion settings that add one behavior choice, which is set to ExcludeElement after
''' the base constructor runs.
''' </summary>
Public Class XmlReportVisualizationReportElementExclusionSettingsStructure
    Inherits VisualizationReportElementExclusionSettingsStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ExclusionBehavior As XmlReportVisualizationReportElementExclusionBehavior

    Public Sub New()

        MyBase.New

        Me.ExclusionBehavior = XmlReportVisualizationReportElementExclusionBehavior.ExcludeElement

    End Sub

End Class
