Namespace Web
  ''' <summary>
  ''' A left style property for CSS
  ''' </summary>
  Friend Class CssStyleLeftProperty
    Inherits CssStyleLengthValueProperty


    'Since on core version overidden properties cannot be changed, we implement a different property for each subclass 
    Private _Name As String
    ''' <summary>
    ''' Each subclass keeps its own backing field because overridden properties cannot be changed on
    ''' the core version.
    ''' </summary>
    Friend Overrides ReadOnly Property Name() As String
      Get
        Return _Name
      End Get
    End Property

    ''' <summary>
    ''' Protected so that instances come only from the factories below, which fix the length type.
    ''' </summary>
    Protected Sub New(pValue As Double, pLength As LengthType)
      MyBase.new(pValue, pLength)
      _Name = "left"
    End Sub

    ''' <summary>
    ''' Shadows hides the base factories, so callers get the left-specific type.
    ''' </summary>
    Friend Shared Shadows Function FromPixels(pPixels As Double) As CssStyleLeftProperty
      Return New CssStyleLeftProperty(pPixels, LengthType.Pixels)
    End Function

    Friend Shared Shadows Function FromPoints(pPoints As Double) As CssStyleLeftProperty
      Return New CssStyleLeftProperty(pPoints, LengthType.Points)
    End Function

    Friend Shared Shadows Function FromPercentage(pPercentage As Double) As CssStyleLeftProperty
      Return New CssStyleLeftProperty(pPercentage, LengthType.Percentage)
    End Function

    Friend Shared Shadows Function FromAuto() As CssStyleLeftProperty
      ' Auto has no length, so Double.MinValue is passed only to fill the value slot.
      Return New CssStyleLeftProperty(Double.MinValue, LengthType.Auto)
    End Function

  End Class
End Namespace
