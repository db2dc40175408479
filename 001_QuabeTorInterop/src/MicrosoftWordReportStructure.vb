''' <summary>
''' Settings for a template-based report that carry a culture name expression and declare the output
''' formats the report supports.
''' </summary>
Public Class MicrosoftWordReportStructure
    Inherits TemplateBasedReportStructure
    Implements ICultureAwareReportStructure

#Region "Settings"

    <InteropStructureProperty(False)> _
    Public Property CultureName() As ExpressionStructure = Nothing Implements ICultureAwareReportStructure.CultureName

#End Region

#Region "Overridden Methods"
    ''' <summary>
    ''' Offers PDF, Word document and HTML; unlike the Excel report, it lists no PNG image and no
    ''' second workbook format.
    ''' </summary>
    Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
        Return New FileType() _
                      {
                          FileType.AdobePdfDocument, _
                          FileType.MicrosoftWordDocument, _
                          FileType.HtmlDocument
                      }
    End Function

#End Region

End Class
