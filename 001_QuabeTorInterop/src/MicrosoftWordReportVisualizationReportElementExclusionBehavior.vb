''' <summary>
''' Byte-backed ways to exclude a Word report element: just the element, a chart, or the parent
''' table.
''' </summary>
Public Enum MicrosoftWordReportVisualizationReportElementExclusionBehavior As Byte
    ExcludeElement
    ExcludeChart
    ExcludeParentTable
End Enum
