''' <summary>
''' A report element that adds no members of its own to ReportElementStructure.
''' </summary>
Public Class ConditionReportElementStructure
  Inherits ReportElementStructure

End Class
