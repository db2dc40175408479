' Intermediate base for visualization elements whose output is graphical, such as images.
Namespace Persistency.Entities
  Friend MustInherit Class GraphicVisualizationReportElement
    Inherits VisualizationReportElement

  End Class
End Namespace
