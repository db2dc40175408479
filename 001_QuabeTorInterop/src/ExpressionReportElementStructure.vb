''' <summary>
''' A report element whose content is one expression, which is unset by default.
''' </summary>
Public Class ExpressionReportElementStructure
  Inherits VisualizationReportElementStructure

  <InteropStructureProperty(False)> Public Property Content As ExpressionStructure = Nothing

End Class
