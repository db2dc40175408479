''' <summary>
''' Specifies a report document built straight from a datasource object rather than from a report.
''' To the base file-type settings it adds table export options (row indenting, totals), page size
''' and orientation, and a title expression.
''' </summary>
Public Class CreateReportDocumentFromDatasourceObjectSpecificationStructure
  Inherits CreateReportDocumentSpecificationStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property ExportAsTable As Boolean = False

  <InteropStructureProperty(False)>
  Public Property IndentRows As Boolean = False

  <InteropStructureProperty(False)>
  Public Property IncludeTotals As Boolean = False

  <InteropStructureProperty(False)>
  Public Property PageSize As GlobalPageSizeStructure = Nothing

  ''' <summary>
  ''' Defaults to landscape, while PageSize stays Nothing until it is set.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property PageOrientation As PageOrientation = PageOrientation.Landscape

  <InteropStructureProperty(False)>
  Public Property ReportDocumentTitle As ExpressionStructure = Nothing

End Class
