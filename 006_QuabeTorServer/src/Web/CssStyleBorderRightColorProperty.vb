' Represents the CSS border-right-color declaration holding a color. FromArgb unpacks a 32-bit
' ARGB integer into a color and passes it to FromColor, which creates the instance.
Namespace Web

  ' The border-right-color CSS property sets the color of an element's right border. 
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-right-color

  Friend Class CssStyleBorderRightColorProperty
    Inherits CssStyleColorValueProperty

#Region "Constructors"

    Protected Sub New(ByVal pColor As Drawing.Color)

      MyBase.New(pColor)

    End Sub

#End Region

#Region "Properties"

#Region "Properties - Friend"

    Friend Overrides ReadOnly Property Name As String
      Get
        Return "border-right-color"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    ''' <summary>
    ''' The alpha channel sits in the top byte, so &amp;HFF00FF00 gives opaque green and
    ''' &amp;H0000FF00 gives fully transparent green.
    ''' </summary>
    Friend Shared Function FromArgb(ByVal pArgb As Integer) As CssStyleBorderRightColorProperty

      Return CssStyleBorderRightColorProperty.FromColor(Drawing.Color.FromArgb(pArgb))

    End Function

    Friend Shared Function FromColor(ByVal pColor As Drawing.Color) As CssStyleBorderRightColorProperty

      Return New CssStyleBorderRightColorProperty(pColor)

    End Function

#End Region

#End Region

  End Class

End Namespace
