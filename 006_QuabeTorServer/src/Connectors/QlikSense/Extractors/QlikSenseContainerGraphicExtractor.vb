' Produces an image of a QsContainer visualization. It first renders the whole container in the
' browser through QlikSenseDefaultGraphicExtractor, and during that render it measures the
' bounding box of the second element with class qv-inner-object. If the container exposes a
' visible generic object whose registered graphic extractor is not the default one, that object is
' extracted on its own at the measured size. It is then painted over the container render at the
' measured offset; otherwise the plain container render is returned unchanged.
Imports QuabeTor.Server.Web
Namespace Connectors.QlikSense.Extractors
  Friend Class QlikSenseContainerGraphicExtractor
    Inherits QlikSenseGraphicExtractor

    ''' <summary>
    ''' Shadows the base property with a cast, so a visualization that is not a QsContainer raises
    ''' InvalidCastException on first access.
    ''' </summary>
    Private ReadOnly Property Visualization As Model.QsContainer
      Get
        Return DirectCast(MyBase.Visualization, Model.QsContainer)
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
      ' Integer.MinValue marks each measurement as not yet set; the four values are filled only
      ' inside the render callback below, so they are meaningful only after that Extract call has
      ' returned.
      Dim lClassInstanceOffsetX As Integer = Integer.MinValue
      Dim lClassInstanceOffsetY As Integer = Integer.MinValue
      Dim lContainerObjectWith As Integer = Integer.MinValue
      Dim lContainerObjectHeight As Integer = Integer.MinValue
      Dim lContainerGraphic As Data.Graphic = Nothing
      Dim lContainerBitmap As Bitmap = Nothing
      Dim lClassInstanceGraphic As Data.Graphic = Nothing 'Auf diese oberste Instanz der Klasse bezieht sich der Customer
      ' Only the first visible generic object is considered; any further visible objects are
      ' ignored.
      Dim lVisibleGenericObjectIdentifier As Model.QsGenericObjectIdentifier = Visualization.GetVisibleGenericObjectIdentifiers.FirstOrDefault
      Dim lFinalContainerGraphic As Data.Graphic = Nothing
      Dim lClassInstanceGraphicExtractorType As DatasourceConnector.ExtractorTypeQueryResult = Nothing

      Dim lContainer As Data.Graphic = New QlikSenseDefaultGraphicExtractor(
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
          ' conversion, so fractional browser coordinates are rounded to whole pixels.
          lClassInstanceOffsetX = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().x") - 1
          lClassInstanceOffsetY = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().y")
          lContainerObjectWith = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().width")
          lContainerObjectHeight = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('qv-inner-object')[1].getBoundingClientRect().height") - 1
        End Sub
      ).Extract()

      If lVisibleGenericObjectIdentifier Is Nothing Then ' Wenn der Container keine weiter Klasse geerbt hat, so wird nur der Enrichor des Containers abgerufen und ausgegeben.
        Return lContainer
      End If
      'Die ExtractorTypeQueryResult für das oberste Objekt der Klasse wird abgerufen, um den Enrichor bekommen zu können. Ist kein Enrichor dafür definiert, 
      'so wird nicht auf die Klasse zugegriffen und es wird versucht, das vom DefaultGraphicEnrichor geholte Objekt direkt auszugeben.
      lClassInstanceGraphicExtractorType = AppConnector.QueryExtractorTypeInformation(lVisibleGenericObjectIdentifier.Id, GetType(Data.Graphic), GetType(QlikSenseGraphicExtractor))
      If lClassInstanceGraphicExtractorType.ResultType <> DatasourceConnector.ExtractorTypeQueryResultType.Success OrElse
      QlikSenseDefaultGraphicExtractor.IsDefaultExtractor(lClassInstanceGraphicExtractorType.TypeInformation) Then
        Return lContainer
      End If

      ' The child is requested at the measured unzoomed width and height, with the same ZoomFactor
      ' passed along as for the container render.
      lClassInstanceGraphic = AppConnector.ExtractGraphic( 'Es wird versucht, das Objekt über den Enrichor abzurufen
        lVisibleGenericObjectIdentifier.Id,
        lContainerObjectWith,
        lContainerObjectHeight,
        ZoomFactor,
        DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal,
        New Data.NamedValueCollection()
      )

      ' The canvas takes the container's zoomed size, so any part of the child reaching past that
      ' area is clipped when drawn.
      lContainerBitmap = New Bitmap(lContainer.ZoomedWidth, lContainer.ZoomedHeight)

      Using lGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lContainerBitmap)
        lGraphics.DrawImage(lContainer.Image, 0, 0)
        ' Each source image is disposed as soon as it has been drawn; only the new bitmap is kept,
        ' and it is owned by the returned Graphic.
        lContainer.Image.Dispose()
        ' Offsets are measured in unzoomed browser pixels and scaled here: an offset of 40 by 12
        ' at ZoomFactor 1.5 places the child at 60 by 18 on the canvas.
        lGraphics.DrawImage(lClassInstanceGraphic.Image, lClassInstanceOffsetX * ZoomFactor, lClassInstanceOffsetY * ZoomFactor)
        lClassInstanceGraphic.Image.Dispose()
      End Using

      lContainerGraphic = New Data.Graphic(lContainerBitmap, ZoomFactor)
      lFinalContainerGraphic = lContainerGraphic 'Dieses Graphic-Objekt ist das tatsächliche Ergebnis des GraphicExtractor

      Return lFinalContainerGraphic
    End Function
  End Class
End Namespace
