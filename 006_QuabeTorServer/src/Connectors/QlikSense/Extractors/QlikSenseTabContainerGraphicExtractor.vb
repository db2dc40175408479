' Produces an image of a QsTabContainer visualization. The whole tab container is rendered in the
' browser through QlikSenseDefaultGraphicExtractor, and during that render the box of the second
' element with class qv-inner-object is measured. If the first visible generic object has a
' registered non-default graphic extractor, it is extracted on its own at the measured size and
' painted over the tab container at the measured offset. In every other case the plain render is
' returned.
Imports QuabeTor.Server.Web
Namespace Connectors.QlikSense.Extractors
  Friend Class QlikSenseTabContainerGraphicExtractor
    Inherits QlikSenseGraphicExtractor

    ''' <summary>
    ''' Shadows the base property with a cast, so a visualization that is not a QsTabContainer
    ''' raises InvalidCastException on first access.
    ''' </summary>
    Private ReadOnly Property Visualization As Model.QsTabContainer
      Get
        Return DirectCast(MyBase.Visualization, Model.QsTabContainer)
      End Get
    End Property

    Friend Sub New(pAppConnector As QsAppConnector,
                   pDatasourceObject As Persistency.Entities.DatasourceObject,
                   pVisualization As Model.QsVisualization,
                   pIntendedWidth As Integer,
                   pIntendedHeight As Integer,
                   pZoomFactor As Decimal,
                   pParameters As Data.NamedValueCollection,
                   pSettings As Data.NamedValueCollection)
      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
    End Sub

    Friend Overrides Function Extract() As Object
      ' Integer.MinValue marks each measurement as unset; the render callback below fills them, so
      ' they hold real values only after that Extract call returns.
      Dim lTabClassInstanceOffsetX As Integer = Integer.MinValue
      Dim lTabclassInstanceOffsetY As Integer = Integer.MinValue
      Dim lTabcontainerObjectWith As Integer = Integer.MinValue
      Dim lTabcontainerObjectHeight As Integer = Integer.MinValue
      Dim lContainerGraphic As Data.Graphic = Nothing
      Dim lContainerBitmap As Bitmap = Nothing
      Dim lTabClassInstanceGraphic As Data.Graphic = Nothing
      ' FirstOrDefault yields Nothing for a tab container with no visible object, which leads to
      ' the early return below.
      Dim lVisibleGenericObjectIdentifier As Model.QsGenericObjectIdentifier = Visualization.GetVisibleGenericObjectIdentifiers.FirstOrDefault
      Dim lFinalTabContainerGraphic As Data.Graphic = Nothing
      Dim lTabClassInstanceGraphicExtractorType As DatasourceConnector.ExtractorTypeQueryResult = Nothing

      Dim lTabcontainer As Data.Graphic = New QlikSenseDefaultGraphicExtractor(
        AppConnector,
        DatasourceObject,
        Visualization,
        IntendedWidth,
        IntendedHeight,
        ZoomFactor,
        Settings,
        New Data.NamedValueCollection(),
        Sub(pcontent As WebBrowserContent, pView As WebBrowserView)
          ' The JavaScript results come back as Object and are narrowed to Integer by implicit
          ' conversion, so fractional coordinates are rounded to whole pixels.
          lTabClassInstanceOffsetX = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().x") - 1
          lTabclassInstanceOffsetY = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().y")
          lTabcontainerObjectWith = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().width")
          lTabcontainerObjectHeight = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().height") - 1
        End Sub
      ).Extract()
      If lVisibleGenericObjectIdentifier Is Nothing Then
        Return lTabcontainer
      End If
      ' If the lookup does not succeed or only the default extractor is registered, no separate
      ' rendering is made and the plain render is returned.
      lTabClassInstanceGraphicExtractorType = AppConnector.QueryExtractorTypeInformation(lVisibleGenericObjectIdentifier.Id, GetType(Data.Graphic), GetType(QlikSenseGraphicExtractor))
      If lTabClassInstanceGraphicExtractorType.ResultType <> DatasourceConnector.ExtractorTypeQueryResultType.Success OrElse
      QlikSenseDefaultGraphicExtractor.IsDefaultExtractor(lTabClassInstanceGraphicExtractorType.TypeInformation) Then
        Return lTabcontainer
      End If

      ' The object is requested at the measured unzoomed size, with the same ZoomFactor as the tab
      ' container render.
      lTabClassInstanceGraphic = AppConnector.ExtractGraphic(
                                                                lVisibleGenericObjectIdentifier.Id,
                                                                lTabcontainerObjectWith,
                                                                lTabcontainerObjectHeight,
                                                                ZoomFactor,
                                                                DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal,
                                                                New Data.NamedValueCollection()
                                                            )

      ' The canvas has the tab container's zoomed size, so any part of the object reaching past it
      ' is clipped.
      lContainerBitmap = New Bitmap(lTabcontainer.ZoomedWidth, lTabcontainer.ZoomedHeight)

      Using lGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lContainerBitmap)
        lGraphics.DrawImage(lTabcontainer.Image, 0, 0)
        lTabcontainer.Image.Dispose()
        ' The measured offset is scaled by ZoomFactor: 30 by 50 at ZoomFactor 2 places the object
        ' at 60 by 100 on the canvas.
        lGraphics.DrawImage(lTabClassInstanceGraphic.Image, lTabClassInstanceOffsetX * ZoomFactor, lTabclassInstanceOffsetY * ZoomFactor)
        lTabClassInstanceGraphic.Image.Dispose()
      End Using
      ' The returned Graphic owns the new bitmap; both source images have already been disposed
      ' after drawing.
      lContainerGraphic = New Data.Graphic(lContainerBitmap, ZoomFactor)
      lFinalTabContainerGraphic = lContainerGraphic

      Return lFinalTabContainerGraphic
    End Function
  End Class
End Namespace
