''' <summary>
''' Byte-backed ways to exclude an XML report element: just the element, or its parent XML element.
''' </summary>
Public Enum XmlReportVisualizationReportElementExclusionBehavior As Byte
    ExcludeElement
    ExcludeParentXmlElement
End Enum
