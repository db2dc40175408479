''' <summary>
''' A template-based report that produces only CSV files. It is configured by a culture expression,
''' a field separator, a code page and an RFC 4180 flag.
''' </summary>
Public Class CsvReportStructure
  Inherits TemplateBasedReportStructure
  Implements ICultureAwareReportStructure

  Public Sub New()
    MyBase.New
  End Sub

  <InteropStructureProperty(False)>
  Public Property CultureName As ExpressionStructure = Nothing Implements ICultureAwareReportStructure.CultureName

  <InteropStructureProperty(False)>
  Public Property Separator As String = ";"

  ''' <summary>
  ''' The default is the numeric code page of UTF-8, read from System.Text.Encoding.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property CodePage As Integer = System.Text.Encoding.UTF8.CodePage

  <InteropStructureProperty(False)>
  Public Property EnforceRfc4180 As Boolean = False


  ''' <summary>
  ''' Returns a one-element array, so CSV is the only file type this report offers.
  ''' </summary>
  Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
    Return {FileType.CsvFile}
  End Function
End Class
