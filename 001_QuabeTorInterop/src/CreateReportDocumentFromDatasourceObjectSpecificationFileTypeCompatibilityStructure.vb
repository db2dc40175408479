''' <summary>
''' Holds three lists of file types: those that support table export, graphic export and page
''' layout. Each list starts as an empty array, not Nothing.
''' </summary>
Public Class CreateReportDocumentFromDatasourceObjectSpecificationFileTypeCompatibilityStructure
  Inherits InteropStructure

  <InteropStructureProperty(False)>
  Public Property ExportAsTableSupporters As FileType() = {}

  <InteropStructureProperty(False)>
  Public Property ExportAsGraphicSupporters As FileType() = {}

  <InteropStructureProperty(False)>
  Public Property PageLayoutSupporters As FileType() = {}

End Class
