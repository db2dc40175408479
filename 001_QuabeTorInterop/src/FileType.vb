''' <summary>
''' Integer-backed file kinds with explicit values 0 to 12 and Unknown at 255 (&amp;HFF), so the
''' stored numbers stay the same if members are reordered.
''' </summary>
Public Enum FileType
    AdobePdfDocument = 0
    MicrosoftExcelWorkbook = 1
    MicrosoftPowerPointPresentation = 2
    MicrosoftWordDocument = 3
    ZipFile = 4
    HtmlDocument = 5
    CsvFile = 6
    BmpImage = 7
    PngImage = 8
    JpegImage = 9
    TextFile = 10
    XmlFile = 11
    MicrosoftExcelMacroEnabledWorkbook = 12
    Unknown = &HFF
End Enum
