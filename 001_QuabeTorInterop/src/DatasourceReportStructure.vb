''' <summary>
''' Pairs a report name with its string ReportId, both empty by default.
''' </summary>
Public Class DatasourceReportStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property Name As String = String.Empty
  <InteropStructureProperty(False)>
  Public Property ReportId As String = String.Empty
End Class
