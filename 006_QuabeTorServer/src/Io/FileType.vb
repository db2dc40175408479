Namespace Io
''' <summary>
''' Listed types take 0 to 12, so an unset field reads as AdobePdfDocument (0), not Unknown.
''' </summary>
Friend Enum FileType As Byte

#Region "Values"

  AdobePdfDocument

  MicrosoftExcelWorkbook

  MicrosoftPowerPointPresentation

  MicrosoftWordDocument

  ''' <summary>
  ''' The file is encoded with the ZIP compression format.
  ''' </summary>
  ''' <remarks></remarks>
  ZipFile

  HtmlDocument

  CsvFile

  BmpImage

  PngImage

  JpegImage

  TextFile

  XmlFile

  MicrosoftExcelMacroEnabledWorkbook

  ''' <summary>
  ''' Pinned to 255, the top of the Byte range, so types appended after
  ''' MicrosoftExcelMacroEnabledWorkbook never collide with it.
  ''' </summary>
  Unknown = Byte.MaxValue

#End Region

End Enum
End Namespace
