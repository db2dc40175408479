' Renders a trueChart object in the app connector's web browser and returns the resulting graphic.
' The extraction options take the intended width, height, padding and zoom factor from the base
' extractor and use a two-minute timeout. The TrueChart_QueryParameters parameter is passed as the
' query parameter option and not appended to the object URL.
Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Extracts images from QlikSense trueChart objects.
    ''' </summary>
    Friend Class QlikSenseTrueChartGraphicExtractor
        Inherits QlikSenseGraphicExtractor

#Region "Private fields"

        Private ReadOnly _QueryParameters As String = String.Empty

#End Region

#Region "Private properties"

        Private ReadOnly Property QueryParameters As String
            Get
                Return _QueryParameters
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As Model.QsVisualization,
                       pIntendedWidth As Integer,
                       pIntendedHeight As Integer,
                       pZoomFactor As Decimal,
                       pParameters As Data.NamedValueCollection,
                       pSettings As Data.NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
            ' An absent parameter gives an empty string, so the object is loaded without extra
            ' query parameters.
            _QueryParameters = pParameters.GetFirstValueAs(Of String)("TrueChart_QueryParameters", String.Empty)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Only the Graphic of the browser content is returned; the HTML the same extraction
        ''' produces is not used here.
        ''' </summary>
        Friend Overrides Function Extract() As Object
            Return Contexts.TrueChartContext.ExtractWebBrowserContent(AppConnector.WebBrowser,
                                                                      New Server.Web.WebBrowserContentExtractionOptions(
                                                                        AppConnector.GetSingleObjectUrl(ObjectId),
                                                                        IntendedWidth,
                                                                        IntendedHeight,
                                                                        Padding,
                                                                        ZoomFactor,
                                                                        TimeSpan.FromMinutes(2),
                                                                        QueryParameters,
                                                                        String.Empty),
                                                                      New Web.QlikSenseWebBrowserContentExtractor(
                                                                        TimeSpan.FromSeconds(2.5),
                                                                        False,
                                                                        False,
                                                                        Nothing)).Graphic
        End Function

#End Region

    End Class

End Namespace
