' Extracts a single object's graphic with a Qlik Sense browser content extractor. The extractor is
' given a check that scans the page HTML for a div whose aitextstatus attribute is "1". The wait
' time and two check flags come from the settings. When absent, they fall back to the default
' extractor's wait time and to False. A second constructor accepts an interceptor, which is passed
' on to ExtractSingleObjectGraphic after content extraction. IsDefaultExtractor tells whether type
' information names the default graphic extractor with an unchanged wait time.
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikSense.Web
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Extractors
  Friend Class QlikSenseMoveXMAiAssistantV3GraphicExtractor
    Inherits QlikSenseGraphicExtractor

    ''' <summary>
    ''' Stays Nothing when the first constructor is used, and is passed on unchanged in that case
    ''' too.
    ''' </summary>
    Private ReadOnly _PostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView) = Nothing

    Private ReadOnly Property PostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView)
      Get
        Return _PostExtractionInterceptor
      End Get
    End Property

    Friend Shared ReadOnly Property DefaultWaitTime As TimeSpan = TimeSpan.FromMilliseconds(500)

    Friend Sub New(pAppConnector As QsAppConnector,
                   pDatasourceObject As Persistency.Entities.DatasourceObject,
                   pVisualization As QsVisualization,
                   pIntendedWidth As Integer,
                   pIntendedHeight As Integer,
                   pZoomFactor As Decimal,
                   pParameters As Data.NamedValueCollection,
                   pSettings As Data.NamedValueCollection)
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
    End Sub
    ''' <summary>
    ''' Same as the first constructor, but it also stores the interceptor that Extract hands to
    ''' ExtractSingleObjectGraphic.
    ''' </summary>
    Friend Sub New(pAppConnector As QsAppConnector,
                   pDatasourceObject As Persistency.Entities.DatasourceObject,
                   pVisualization As QsVisualization,
                   pIntendedWidth As Integer,
                   pIntendedHeight As Integer,
                   pZoomFactor As Decimal,
                   pParameters As Data.NamedValueCollection,
                   pSettings As Data.NamedValueCollection,
                   pPostExtractionInterceptor As Action(Of WebBrowserContent, WebBrowserView))
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
      _PostExtractionInterceptor = pPostExtractionInterceptor
    End Sub

    Friend Overrides Function Extract() As Object
      ' WaitTime is read as milliseconds. For example, a setting of 2000 gives two seconds, and a
      ' missing setting uses the default extractor's wait time.
      Dim lWaitTime = TimeSpan.FromMilliseconds(Settings.GetFirstValueAs(Of Double)("WaitTime", QlikSenseDefaultGraphicExtractor.DefaultWaitTime.TotalMilliseconds))
      Dim lCheckForStaticImage = Settings.GetFirstValueAs(Of Boolean)("CheckForStaticImage", False)
      Dim lCheckForResolvedNetworkRequests = Settings.GetFirstValueAs(Of Boolean)("CheckForResolvedNetworkRequests", False)
      ' The check function parses the page's current HTML into a fresh document on every call. It
      ' returns True as soon as it finds a matching div and False if none exists.
      Return ExtractSingleObjectGraphic(New QlikSenseWebBrowserContentExtractor(lWaitTime, lCheckForStaticImage, lCheckForResolvedNetworkRequests, Function(pView As WebBrowserView) As Boolean
                                                                                                                                                Dim lDocument = New Io.HtmlDocument
                                                                                                                                                lDocument.SetHtmlCode(pView.GetHtmlCode())

                                                                                                                                                For Each lElement In lDocument.RootElement.GetAllChildren(Of Io.HtmlDocument.DocumentDivElement)()
                                                                                                                                                  ' Divs without the attribute read as "0", so they
                                                                                                                                                  ' never satisfy the check. Only the exact string "1"
                                                                                                                                                  ' counts.
                                                                                                                                                  Dim lstatus = lElement.SourceNode.GetAttributeValue("aitextstatus", "0")
                                                                                                                                                  If lstatus = "1" Then
                                                                                                                                                    Return True
                                                                                                                                                  End If
                                                                                                                                                Next
                                                                                                                                                Return False
                                                                                                                                              End Function
                                                                                                                                               ), String.Empty, String.Empty, PostExtractionInterceptor)
    End Function

    ''' <summary>
    ''' Returns True only when the type is exactly QlikSenseDefaultGraphicExtractor and its WaitTime
    ''' setting equals the default. A missing WaitTime counts as the default, while any other value,
    ''' such as 1000 against the default, returns False. The comparison is an exact Double equality.
    ''' </summary>
    Friend Shared Function IsDefaultExtractor(pTypeInformation As DatasourceConnector.ExtractorTypeInformation) As Boolean
      If pTypeInformation.Type IsNot GetType(QlikSenseDefaultGraphicExtractor) Then
        Return False
      ElseIf Not pTypeInformation.Settings.GetFirstValueAs(Of Double)("WaitTime", QlikSenseDefaultGraphicExtractor.DefaultWaitTime.TotalMilliseconds) = QlikSenseDefaultGraphicExtractor.DefaultWaitTime.TotalMilliseconds Then
        Return False
      Else
        Return True
      End If
    End Function
  End Class
End Namespace
