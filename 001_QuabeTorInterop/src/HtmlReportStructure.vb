''' <summary>
''' A template-based report with a page size, an orientation and a culture-name expression, the last
''' implementing ICultureAwareReportStructure. Orientation defaults to Portrait and the other two to
''' Nothing. GetSupportedFileTypes returns exactly two types, PDF and HTML documents.
''' </summary>
Public Class HtmlReportStructure
            Inherits TemplateBasedReportStructure
            Implements ICultureAwareReportStructure

            <InteropStructureProperty(False)> Public Property PageSize As PageSizeStructure = Nothing
            <InteropStructureProperty(False)> Public Property PageOrientation As PageOrientation = PageOrientation.Portrait
            <InteropStructureProperty(False)> Public Property CultureName As ExpressionStructure = Nothing Implements ICultureAwareReportStructure.CultureName

            Public Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)

                Return {FileType.AdobePdfDocument, FileType.HtmlDocument}

            End Function

        End Class
