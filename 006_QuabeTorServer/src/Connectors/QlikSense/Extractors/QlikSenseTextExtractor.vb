' Base for Qlik Sense extractors that read an object's rendered content through the app
' connector's web browser instead of the hypercube. The constructor stores the connector,
' datasource object and visualization. ExtractSingleObject loads the single-object URL for
' ObjectId with fixed options and the caller's content extractor, and ExtractSingleObjectHtmlCode
' returns only that content's HTML.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Extractors

    Friend MustInherit Class QlikSenseTextExtractor
        Inherits DatasourceObjectTextExtractor

#Region "Construction"

        Friend Sub New(pAppConnector As QsAppConnector,
                       pDatasourceObject As Persistency.Entities.DatasourceObject,
                       pVisualization As QsVisualization,
                       pSettings As Data.NamedValueCollection)

            ' pDatasourceObject must not be Nothing, because its ObjectId is read here for the
            ' base class.
            MyBase.New(pDatasourceObject.ObjectId, pSettings)
            _AppConnector = pAppConnector
            _DatasourceObject = pDatasourceObject
            _Visualization = pVisualization

        End Sub

#End Region

#Region "Declarations"

        Private _DatasourceObject As Persistency.Entities.DatasourceObject = Nothing
        Protected ReadOnly Property DatasourceObject As Persistency.Entities.DatasourceObject
            Get
                Return _DatasourceObject
            End Get
        End Property

        Private _AppConnector As QsAppConnector = Nothing
        Protected ReadOnly Property AppConnector As QsAppConnector
            Get
                Return _AppConnector
            End Get
        End Property

        Private _Visualization As QsVisualization = Nothing
        Protected ReadOnly Property Visualization As QsVisualization
            Get
                Return _Visualization
            End Get
        End Property

#End Region

#Region "Extraction"

        Protected Function ExtractSingleObject(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor) As WebBrowserContent

            ' The URL comes from ObjectId. The remaining options are fixed values that no setting
            ' changes, including a two-minute time span.
            Return AppConnector.WebBrowser.GetContent(New WebBrowserContentExtractionOptions(AppConnector.GetSingleObjectUrl(ObjectId), 500, 500, 0, 1D, TimeSpan.FromMinutes(2), String.Empty, String.Empty), pWebBrowserContentExtractor, Nothing)

        End Function

        Protected Function ExtractSingleObjectHtmlCode(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor) As String

            Return ExtractSingleObject(pWebBrowserContentExtractor).HtmlCode

        End Function

#End Region

    End Class

End Namespace
