''' <summary>
''' Url and Text are expressions rather than plain strings, and both stay Nothing until assigned.
''' </summary>
Public Class HyperlinkReportElementStructure
    Inherits VisualizationReportElementStructure

#Region "Constructors"
    Public Sub New()

    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the url of the hyperlink.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Url As ExpressionStructure = Nothing
    ''' <summary>
    ''' Gets or sets the text of the hyperlink.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public Property Text As ExpressionStructure = Nothing
#End Region
End Class
