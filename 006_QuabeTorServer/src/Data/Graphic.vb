' Wraps an image that was rendered at a zoom factor, and relates its pixel size to the intended
' size in unzoomed units. Crop, resize and transparency operations each go through GdiPlusRenderer
' and return a new Graphic. All of them keep the current zoom except the resize overload that
' takes its own. Positions and sizes given in intended units are multiplied by ZoomFactor before
' reaching the renderer, and cropping margins coming back are divided by it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports QuabeTor.Server.Rendering.GdiPlus

Namespace Data
  Friend Class Graphic

    Friend Property Image As Image = Nothing

    ''' <summary>
    ''' Reciprocal of the zoom: zoom 2 gives 0.5, and ScalePercentage gives 50. A ZoomFactor of 0
    ''' makes this Decimal division throw.
    ''' </summary>
    Friend ReadOnly Property ScaleFactor As Decimal
      Get
        Return 1 / ZoomFactor
      End Get
    End Property
    Friend ReadOnly Property ScalePercentage As Integer
      Get
        Return Me.ScaleFactor * 100
      End Get
    End Property

    ''' <summary>
    ''' Pixel width scaled back to intended units and rounded to an Integer; an 800-pixel image at
    ''' zoom 2 gives 400.
    ''' </summary>
    Friend ReadOnly Property IntendedWidth As Integer
      Get
        Return Me.Image.Width * Me.ScaleFactor
      End Get
    End Property
    Friend ReadOnly Property IntendedHeight As Integer
      Get
        Return Me.Image.Height * Me.ScaleFactor
      End Get
    End Property

    Friend Property ZoomFactor As Decimal = 1
    Friend ReadOnly Property ZoomPercentage As Integer
      Get
        Return Me.ZoomFactor * 100
      End Get
    End Property

    ''' <summary>
    ''' The zoomed size is simply the stored image's pixel size.
    ''' </summary>
    Friend ReadOnly Property ZoomedWidth As Integer
      Get
        Return Me.Image.Width
      End Get
    End Property
    Friend ReadOnly Property ZoomedHeight As Integer
      Get
        Return Me.Image.Height
      End Get
    End Property

#Region "Construction and Destruction"

    Friend Sub New(ByVal pImage As Image, ByVal pZoomFactor As Decimal)
      Me.Image = pImage
      Me.ZoomFactor = pZoomFactor
    End Sub

#End Region

#Region "Methods - public general"

    Friend Function GetCroppingData() As CroppingData
      Dim wResult As New CroppingData
      ' The renderer reports margins in image pixels; dividing by the zoom converts them to
      ' intended units, so a 40-pixel top margin at zoom 2 becomes 20.
      With GdiPlusRenderer.GetCroppingData(Me.Image)
        wResult.Top = .Top / Me.ZoomFactor
        wResult.Bottom = .Bottom / Me.ZoomFactor
        wResult.Left = .Left / Me.ZoomFactor
        wResult.Right = .Right / Me.ZoomFactor
      End With
      Return wResult
    End Function
    Friend Function GetCroppedGraphic() As Graphic
      Dim wResultImage As Image = Nothing
      Dim wResult As Graphic = Nothing
      wResultImage = GdiPlusRenderer.GetCroppedImage(Me.Image)
      wResult = New Graphic(wResultImage, Me.ZoomFactor)
      Return wResult
    End Function
    Friend Function GetCroppedGraphic(ByVal pTop As Integer, ByVal pBottom As Integer, ByVal pLeft As Integer, ByVal pRight As Integer) As Graphic
      Dim wResultImage As Image = Nothing
      Dim wResult As Graphic = Nothing
      ' Margins arrive in intended units and are scaled to pixels, so a top of 10 at zoom 1.5
      ' crops 15 pixels.
      wResultImage = GdiPlusRenderer.GetCroppedImage(Me.Image, pTop * Me.ZoomFactor, pBottom * Me.ZoomFactor, pLeft * Me.ZoomFactor, pRight * Me.ZoomFactor)
      wResult = New Graphic(wResultImage, Me.ZoomFactor)
      Return wResult
    End Function

    Friend Function GetResizedGraphic(ByVal pIntendedWidth As Integer, ByVal pIntendedHeight As Integer) As Graphic
      Dim wResultImage As Image = Nothing
      Dim wResult As Graphic = Nothing
      ' Target pixel size is intended size times zoom; 100×50 at zoom 2 produces a 200×100 image.
      wResultImage = GdiPlusRenderer.GetResizedImage(Me.Image, New Size(pIntendedWidth * Me.ZoomFactor, pIntendedHeight * Me.ZoomFactor))
      wResult = New Graphic(wResultImage, Me.ZoomFactor)
      Return wResult
    End Function
    Friend Function GetResizedGraphic(ByVal pIntendedWidth As Integer, ByVal pIntendedHeight As Integer, ByVal pZoomFactor As Decimal) As Graphic
      Dim wResultImage As Image = Nothing
      Dim wResult As Graphic = Nothing
      wResultImage = GdiPlusRenderer.GetResizedImage(Me.Image, New Size(pIntendedWidth * pZoomFactor, pIntendedHeight * pZoomFactor))
      ' The result carries the new zoom, so its IntendedWidth and IntendedHeight come back as the
      ' requested sizes, up to rounding.
      wResult = New Graphic(wResultImage, pZoomFactor)
      Return wResult
    End Function

    Friend Function GetTransparentGraphic() As Graphic
      Dim wResultImage As Image = Nothing
      Dim wResult As Graphic = Nothing
      wResultImage = GdiPlusRenderer.GetTransparentImage(Me.Image)
      wResult = New Graphic(wResultImage, Me.ZoomFactor)
      Return wResult
    End Function

    Friend Function GetArray(ByVal pImageFormat As ImageFormat) As Byte()
      Return ImageSupporter.ConvertToBytes(Me.Image, pImageFormat)
    End Function

#End Region

  End Class
End Namespace
