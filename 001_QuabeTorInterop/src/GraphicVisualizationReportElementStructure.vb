''' <summary>
''' An abstract base for graphic report elements, adding nothing to
''' VisualizationReportElementStructure.
''' </summary>
Public MustInherit Class GraphicVisualizationReportElementStructure
  Inherits VisualizationReportElementStructure

End Class
