''' <summary>
''' Byte-backed exclusion behaviour for HTML report elements; its only member, ExcludeElement, has
''' the value 0.
''' </summary>
Public Enum HtmlReportVisualizationReportElementExclusionBehavior As Byte
    ExcludeElement
End Enum
