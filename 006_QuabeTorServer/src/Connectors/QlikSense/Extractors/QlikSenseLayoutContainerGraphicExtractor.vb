' Produces an image of a QsLayoutContainer by rendering it once in the browser through
' QlikSenseDefaultGraphicExtractor, then painting child objects over the result. During that
' render it measures the sn-layout-container box and the padding of the first article element.
' Each child's position and size are percentages of that layout box. Children with a registered
' non-default graphic extractor are extracted separately and drawn at their computed place, while
' all others are left as they appear in the base render.
Imports QuabeTor.Server.Web
Namespace Connectors.QlikSense.Extractors
  Friend Class QlikSenseLayoutContainerGraphicExtractor
    Inherits QlikSenseGraphicExtractor

    ''' <summary>
    ''' Shadows the base property with a cast, so a visualization that is not a QsLayoutContainer
    ''' raises InvalidCastException on first access.
    ''' </summary>
    Private ReadOnly Property Visualization As Model.QsLayoutContainer
      Get
        Return DirectCast(MyBase.Visualization, Model.QsLayoutContainer)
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
      ' The measurements keep their Integer.MinValue or zero start values until the render
      ' callback below assigns them.
      Dim lOffsetX As Integer = Integer.MinValue
      Dim lOffsetY As Integer = Integer.MinValue
      Dim lLayoutWidth As Integer = Integer.MinValue
      Dim lLayoutHeigth As Integer = Integer.MinValue
      Dim lBaseGraphic As Data.Graphic = Nothing
      Dim lResultBitmap As Bitmap = Nothing
      Dim lChildObjectX As Integer = Integer.MinValue
      Dim lChildObjectY As Integer = Integer.MinValue
      Dim lChildObjectWidth As Integer = Integer.MinValue
      Dim lChildObjectHeight As Integer = Integer.MinValue
      Dim lLayout As Model.QsVisualizationLayout = Visualization.Layout
      Dim lPaddingTop As Integer = 0
      Dim lPaddingLeft As Integer = 0
      Dim lChildTabGraphic As Data.Graphic = Nothing
      Dim lChildTabGraphicExtractorType As DatasourceConnector.ExtractorTypeQueryResult = Nothing

      lBaseGraphic = New QlikSenseDefaultGraphicExtractor(
        AppConnector,
        DatasourceObject,
        Visualization,
        IntendedWidth,
        IntendedHeight,
        ZoomFactor,
        Settings,
        New Data.NamedValueCollection(),
        Sub(pcontent As WebBrowserContent, pView As WebBrowserView)
          lOffsetX = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('sn-layout-container')[0].getBoundingClientRect().x") - 1
          lOffsetY = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('sn-layout-container')[0].getBoundingClientRect().y")
          lLayoutWidth = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('sn-layout-container')[0].getBoundingClientRect().width")
          lLayoutHeigth = pView.ExecuteJavaScript(Of Object)("document.getElementsByClassName('sn-layout-container')[0].getBoundingClientRect().height") - 1
          ' Padding arrives as a CSS string such as 8px; the unit is stripped and the rest must be
          ' a whole number, because Convert.ToInt32 rejects a fractional text like 8.5.
          lPaddingTop = Convert.ToInt32(pView.ExecuteJavaScript(Of Object)("window.getComputedStyle(document.getElementsByTagName('article')[0]).paddingTop").ToString.Replace("px", String.Empty))
          lPaddingLeft = Convert.ToInt32(pView.ExecuteJavaScript(Of Object)("window.getComputedStyle(document.getElementsByTagName('article')[0]).paddingLeft").ToString.Replace("px", String.Empty))
        End Sub
      ).Extract()
      ' The result canvas has the base render's zoomed size, so children extending beyond it are
      ' clipped.
      lResultBitmap = New Bitmap(lBaseGraphic.ZoomedWidth, lBaseGraphic.ZoomedHeight)
      Using lResultGraphics As Drawing.Graphics = Drawing.Graphics.FromImage(lResultBitmap)
        lResultGraphics.DrawImage(lBaseGraphic.Image, 0, 0)
        lBaseGraphic.Image.Dispose()

        'Alle Tab Container ausgeben
        For Each lChildObject As Model.QsLayoutContainerObject In Visualization.GetObjects.Reverse()
          ' Children are visited in reverse of GetObjects order, so where two overlap, the earlier
          ' object is painted last and ends up on top. Example: offset 20, layout width 1000,
          ' child X 25 and left padding 10 give 20 + 250 - 10 = 260, which ZoomFactor 2 turns into
          ' 520 when drawn.
          lChildObjectX = lOffsetX + (lLayoutWidth * (lChildObject.X / 100)) - lPaddingLeft
          lChildObjectY = lOffsetY + (lLayoutHeigth * (lChildObject.Y / 100)) - lPaddingTop
          ' Width and height are plain percentages of the layout box: a child with Width 50 in a
          ' 1000-pixel layout is requested 500 pixels wide, rounded to Integer on assignment.
          lChildObjectWidth = (lLayoutWidth * (lChildObject.Width / 100))
          lChildObjectHeight = (lLayoutHeigth * (lChildObject.Height / 100))

          lChildTabGraphicExtractorType = AppConnector.QueryExtractorTypeInformation(lChildObject.ObjectId, GetType(Data.Graphic), GetType(QlikSenseGraphicExtractor))
          If lChildTabGraphicExtractorType.ResultType <> DatasourceConnector.ExtractorTypeQueryResultType.Success OrElse
          QlikSenseDefaultGraphicExtractor.IsDefaultExtractor(lChildTabGraphicExtractorType.TypeInformation) Then
            ' Without a specific non-default extractor the child is not rendered again, and only
            ' what the base render shows at that spot remains.
            Continue For
          Else
            lChildTabGraphic = AppConnector.ExtractGraphic(
                       lChildObject.ObjectId,
                       lChildObjectWidth,
                       lChildObjectHeight,
                       ZoomFactor,
                       DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.KeepOriginal,
                       New Data.NamedValueCollection()
                     )
            lResultGraphics.DrawImage(lChildTabGraphic.Image, lChildObjectX * ZoomFactor, lChildObjectY * ZoomFactor)
            ' Each child image is disposed right after drawing, so only the composite bitmap is
            ' kept.
            lChildTabGraphic.Image.Dispose()
          End If
        Next
      End Using
      ' A new composite is returned even when every child was skipped.
      Return New Data.Graphic(lResultBitmap, ZoomFactor)
    End Function
  End Class
End Namespace
