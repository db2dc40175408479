''' <summary>
''' Byte-backed ways to exclude an Excel report element: just the element, its rows, a chart, or the
''' worksheet.
''' </summary>
Public Enum MicrosoftExcelReportVisualizationReportElementExclusionBehavior As Byte
    ExcludeElement
    ExcludeRows
    ExcludeChart
    ExcludeWorksheet
End Enum
