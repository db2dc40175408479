''' <summary>
''' Specifies a report document built from a report. Its parameter values sit in a read-only
''' collection that is created once and filled in place.
''' </summary>
Public Class CreateReportDocumentFromReportSpecificationStructure
  Inherits CreateReportDocumentSpecificationStructure

  <InteropStructureProperty(False)>
  Public Property Report As ReportStructure = Nothing

  <InteropStructureProperty(False)>
  Public ReadOnly Property ParameterValues As InteropStructureCollection(Of ParameterValueStructure) = New InteropStructureCollection(Of ParameterValueStructure)

End Class
