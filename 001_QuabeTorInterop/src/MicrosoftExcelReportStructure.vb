''' <summary>
''' Settings for a template-based report that add a culture name expression and declare which output
''' formats the report can produce.
''' </summary>
Public Class MicrosoftExcelReportStructure
    Inherits TemplateBasedReportStructure
    Implements ICultureAwareReportStructure

#Region "Settings"

    <InteropStructureProperty(False)> _
    Public Property CultureName() As ExpressionStructure = Nothing Implements ICultureAwareReportStructure.CultureName

#End Region

#Region "Overridden Methods"
    ''' <summary>
    ''' Lists five formats: PDF, Excel workbook, macro-enabled workbook, HTML and PNG image, in a
    ''' new array built on each call.
    ''' </summary>
    Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
        Return New FileType() _
                      {
                          FileType.AdobePdfDocument, _
                          FileType.MicrosoftExcelWorkbook, _
                          FileType.MicrosoftExcelMacroEnabledWorkbook, _
                          FileType.HtmlDocument, _
                          FileType.PngImage
                      }
    End Function

#End Region

End Class
