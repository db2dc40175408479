''' <summary>
''' Abstract base for report document specifications. It holds the output file type, which defaults
''' to PDF, optional settings for that type, and a read-only list of preparation actions that is
''' created eagerly.
''' </summary>
Public MustInherit Class CreateReportDocumentSpecificationStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property FileType As FileType = FileType.AdobePdfDocument

  <InteropStructureProperty(False)>
  Public Property FileTypeSettings As FileTypeSettingsStructure = Nothing

  <InteropStructureProperty(False)>
  Public ReadOnly Property CustomPreparationActions As InteropStructureCollection(Of ActionStructure) = New InteropStructureCollection(Of ActionStructure)

End Class
