' Base for extractors that open one object of a connected app in a web browser and capture its
' content or graphic. The constructor keeps the connector, datasource object and visualization for
' subclasses, and passes the object's id, intended size, zoom factor, parameters and settings to
' the base class. Every extraction overload ends in one call. That call builds options from the
' connector's single-object URL for the object id, the padding, the zoom factor and a fixed
' timeout, then asks the connector's web browser for the content. The graphic overloads return
' only the Graphic of that content.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Extractors
  Friend MustInherit Class QlikSenseGraphicExtractor
     Inherits DatasourceObjectGraphicExtractor

#Region " Instance Variables by Fields "


    Private _DatasourceObject As DatasourceObject = Nothing

    Private _AppConnector As QsAppConnector = Nothing

    Private _Visualization As QsVisualization = Nothing

#End Region

#Region " Properties (Instance) "

    Protected ReadOnly Property DatasourceObject As DatasourceObject
      Get
        Return _DatasourceObject
      End Get
    End Property

    Protected ReadOnly Property AppConnector As QsAppConnector
      Get
        Return _AppConnector
      End Get
    End Property

    Protected ReadOnly Property Visualization As QsVisualization
      Get
        Return _Visualization
      End Get
    End Property

    ''' <summary>
    ''' Default margin of 10 that goes into every extraction's options. Subclasses can override it
    ''' to widen or drop the margin around the object.
    ''' </summary>
    Protected Overridable ReadOnly Property Padding As Integer
      Get
        Return 10
      End Get
    End Property

#End Region

#Region " Constructors "

    Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As DatasourceObject, pVisualization As QsVisualization, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
      ' The object id is read from pDatasourceObject before any field is set, so a Nothing
      ' datasource object fails here.
      MyBase.New(pDatasourceObject.ObjectId, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)

      _AppConnector = pAppConnector
      _DatasourceObject = pDatasourceObject
      _Visualization = pVisualization
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Uses the width and height given at construction, so callers that need another size must use
    ''' the overload below.
    ''' </summary>
    Protected Function ExtractSingleObject(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor, pInjectedQueryParameters As String, pInjectedJavaScriptCode As String, pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView)) As WebBrowserContent
      Return ExtractSingleObject(pWebBrowserContentExtractor, Me.IntendedWidth, Me.IntendedHeight, pInjectedQueryParameters, pInjectedJavaScriptCode, pPostExtractionInterceptor)
    End Function

    Protected Function ExtractSingleObject(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor, pIntendedWidth As Integer, pIntendedHeight As Integer, pInjectedQueryParameters As String, pInjectedJavaScriptCode As String, pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView)) As WebBrowserContent
      ' The timeout is fixed at 355 seconds for every extraction. The query parameters, JavaScript
      ' code and interceptor are passed to GetContent unchanged.
      Return Me.AppConnector.WebBrowser.GetContent(New WebBrowserContentExtractionOptions(Me.AppConnector.GetSingleObjectUrl(Me.ObjectId), pIntendedWidth, pIntendedHeight, Me.Padding, Me.ZoomFactor, TimeSpan.FromSeconds(355), pInjectedQueryParameters, pInjectedJavaScriptCode), pWebBrowserContentExtractor, pPostExtractionInterceptor)
    End Function

    ''' <summary>
    ''' Same as the content overload, but keeps only the Graphic of the result and drops the rest of
    ''' the extracted content.
    ''' </summary>
    Protected Function ExtractSingleObjectGraphic(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor, pInjectedQueryParameters As String, pInjectedJavaScriptCode As String, pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView)) As Graphic
      Return ExtractSingleObject(pWebBrowserContentExtractor, pInjectedQueryParameters, pInjectedJavaScriptCode, pPostExtractionInterceptor).Graphic
    End Function

    Protected Function ExtractSingleObjectGraphic(pWebBrowserContentExtractor As QlikSenseWebBrowserContentExtractor, pIntendedWidth As Integer, pIntendedHeight As Integer, pInjectedQueryParameters As String, pInjectedJavaScriptCode As String, pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView)) As Graphic
      Return ExtractSingleObject(pWebBrowserContentExtractor, pIntendedWidth, pIntendedHeight, pInjectedQueryParameters, pInjectedJavaScriptCode, pPostExtractionInterceptor).Graphic
    End Function

#End Region

  End Class

End Namespace
