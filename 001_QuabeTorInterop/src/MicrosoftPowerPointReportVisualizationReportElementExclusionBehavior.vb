''' <summary>
''' Byte-backed ways to exclude a PowerPoint report element: just the element, its slide, a chart,
''' or the parent table.
''' </summary>
Public Enum MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior As Byte
    ExcludeElement
    ExcludeSlide
    ExcludeChart
    ExcludeParentTable
End Enum
