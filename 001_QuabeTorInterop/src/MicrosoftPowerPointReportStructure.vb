''' <summary>
''' Settings for a template-based report that carry a culture name expression and declare the output
''' formats the report supports.
''' </summary>
Public Class MicrosoftPowerPointReportStructure
    Inherits TemplateBasedReportStructure
    Implements ICultureAwareReportStructure

#Region "Settings"

    <InteropStructureProperty(False)> _
    Public Property CultureName() As ExpressionStructure = Nothing Implements ICultureAwareReportStructure.CultureName

#End Region

#Region "Overridden Methods"
    ''' <summary>
    ''' Only PDF and PowerPoint presentation are offered, fewer than the Excel and Word report
    ''' structures list.
    ''' </summary>
    Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
        Return New FileType() _
                      {
                          FileType.AdobePdfDocument, _
                          FileType.MicrosoftPowerPointPresentation
                      }
    End Function

#End Region

End Class
